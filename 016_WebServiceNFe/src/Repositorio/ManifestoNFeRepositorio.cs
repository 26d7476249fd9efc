/*
 * Reads and writes two tables for one company through a shared Banco: the invoice table
 * Manifestonfe and the per-NSU document table manifestonfe_nsu. The list queries pick invoices
 * that still lack a procNFe document or a first event. Salvar inserts or updates an invoice
 * depending on whether its key already exists, and SalvarEvento stores every downloaded document.
 * ObterUltimoNSU gives the NSU from which distribution queries resume.
 */
using WebServiceNFe.Dominio;
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using WebServiceNFe.Dominio.Enum;

namespace WebServiceNFe.Repositorio
{
    public class ManifestoNFeRepositorio
    {
        private readonly Banco _bancoDeDados;
        private readonly Empresa _empresa;

        public ManifestoNFeRepositorio(Banco banco, Empresa empresa)
        {
            _bancoDeDados = banco;
            _empresa = empresa;
        }

        /// <summary>
        /// Lists invoices that meet all of these: no procNFe_v4.00.xsd document yet in
        /// manifestonfe_nsu, ultimoEventocodigo 1, Exibir 'S', and issued in the last three months.
        /// Results come newest id first, and each one is tagged CienciaDaOperacaoPeloDestinatario.
        /// </summary>
        public List<NotaFiscalEletronica> ListaDeNotasSemXML()
        {
            var sql = new StringBuilder();

            sql.Append("SELECT Chave FROM manifestonfe");
            sql.Append(" WHERE chave NOT IN ( SELECT chave FROM manifestonfe_nsu WHERE tipo = 'procNFe_v4.00.xsd')");
            sql.Append(" AND ultimoEventocodigo = 1 AND  Exibir = 'S'");
            sql.Append(" AND dhemissao > DATE_ADD(CURDATE(), INTERVAL - 3 MONTH) Order by Id Desc ");

            var resultado = new List<NotaFiscalEletronica>();

            OdbcDataReader odbcDataReader = _bancoDeDados.Selecao(sql.ToString());
            while (odbcDataReader.Read())
            {
                NotaFiscalEletronica notaFiscal = new NotaFiscalEletronica();
                notaFiscal.Chave = odbcDataReader.GetString(odbcDataReader.GetOrdinal("Chave"));
                notaFiscal.UltimoEventoCodigo = ETipoEvento.CienciaDaOperacaoPeloDestinatario;
                resultado.Add(notaFiscal);
            }
            return resultado;
        }

        /// <summary>
        /// Lists invoices with ultimoEventocodigo 0 and Exibir 'S', issued in the last ten days,
        /// that have no stored document containing the 110111 tpEvento tag and none of schema
        /// procNFe_v4.00.xsd. Only Chave is filled in; UltimoEventoCodigo keeps its default.
        /// </summary>
        public List<NotaFiscalEletronica> ListaDeNotasSemCienciaDeOperacao()
        {
            var sql = new StringBuilder();

            sql.Append("SELECT Chave FROM manifestonfe");
            sql.Append(" WHERE chave NOT IN ( SELECT chave FROM manifestonfe_nsu WHERE Arquivo LIKE '%<tpEvento>110111</tpEvento>%' OR tipo = 'procNFe_v4.00.xsd')");
            sql.Append(" AND ultimoEventocodigo = 0 AND Exibir = 'S'");
            sql.Append(" AND dhemissao > DATE_ADD(CURDATE(), INTERVAL - 10 DAY) Order by Id Desc ");

            var resultado = new List<NotaFiscalEletronica>();

            OdbcDataReader odbcDataReader = _bancoDeDados.Selecao(sql.ToString());
            while (odbcDataReader.Read())
            {
                NotaFiscalEletronica notaFiscal = new NotaFiscalEletronica();
                notaFiscal.Chave = odbcDataReader.GetString(odbcDataReader.GetOrdinal("Chave"));
                resultado.Add(notaFiscal);
            }
            return resultado;
        }

        /// <summary>
        /// Returns the highest stored NSU, the resume point for distribution. A failed select, or a
        /// NULL maximum from an empty table that cannot be converted, lands in the catch and yields
        /// 0.
        /// </summary>
        public long ObterUltimoNSU()
        {
            try
            {
                var select = _bancoDeDados.SelecaoDeRegistros("SELECT Max(NSU) as UltimoNSU FROM ManifestoNFe_NSU");
                var resultado = select.Rows.OfType<System.Data.DataRow>().FirstOrDefault();

                if (resultado != null)
                    return Convert.ToInt64(resultado["UltimoNSU"]);
                else
                    return 0;
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// Counts rows with the given key, bound as a parameter, and returns true for any count
        /// above zero.
        /// </summary>
        public bool ValidaSeAChaveExisteNoBanco(string chave)
        {
            var select = _bancoDeDados.SelecaoDeRegistros("SELECT count(*) as TotalRegistros FROM ManifestoNFe WHERE chave = ?", chave);
            var resultado = select.Rows.OfType<System.Data.DataRow>().FirstOrDefault();

            if (resultado != null)
                return Convert.ToInt16(resultado["TotalRegistros"]) > 0 ? true : false;
            else
                return false;
        }

        /// <summary>
        /// Upserts by Chave. For a new key it builds INSERT ... SET from every non-null field; for
        /// an existing key it updates only non-empty fields, plus the event code when that code is
        /// above zero. In both cases the values are passed as parameters in the same order their
        /// clauses were appended, and a database error is rethrown as Exception carrying the Banco
        /// message.
        /// </summary>
        public bool Salvar(NotaFiscalEletronica nota)
        {
            StringBuilder sql = new StringBuilder();
            var parametros = new List<object>();
            if (!ValidaSeAChaveExisteNoBanco(nota.Chave))
            {
                //insert
                sql.Append("INSERT INTO Manifestonfe SET");
                sql.Append("  Chave = ?,");
                parametros.Add(nota.Chave);
                if (nota.Cnpj != null)
                {
                    sql.Append(" cnpj = ?,");
                    parametros.Add(nota.Cnpj);
                }
                if (nota.Nome != null)
                {
                    sql.Append(" Nome = ?,");
                    parametros.Add(nota.Nome.Replace("'", "`"));
                }
                if (nota.Ie != null)
                {
                    sql.Append(" ie = ?,");
                    parametros.Add(nota.Ie);
                }
                if (nota.Emitida != null)
                {
                    sql.Append(" dhEmissao = ?,");
                    parametros.Add(nota.Emitida);
                }
                if (nota.ValorNF != null)
                {
                    sql.Append(" Valor = ?,");
                    parametros.Add(nota.ValorNF);
                }
                if (nota.Protocolo != null)
                {
                    sql.Append(" Protocolo = ?, ");
                    parametros.Add(nota.Protocolo);
                }
                // Each earlier clause ends in a comma, so this clause, which is always present,
                // closes the list. Example: a note with only Chave and Nome gives "INSERT INTO
                // Manifestonfe SET  Chave = ?, Nome = ?, ultimoEventocodigo = N" with parameters
                // [Chave, Nome].
                sql.Append(" ultimoEventocodigo = " + ((int)nota.UltimoEventoCodigo).ToString());
                _bancoDeDados.Inserir(sql.ToString(), _empresa, parametros.ToArray());
            }
            else
            {
                //update
                if (nota.Cnpj != "" && nota.Cnpj != null)
                {
                    sql.Append(" cnpj = ?,");
                    parametros.Add(nota.Cnpj);
                }
                if (nota.Nome != "" && nota.Nome != null)
                {
                    sql.Append(" Nome = ?,");
                    parametros.Add(nota.Nome.Replace("'", "`"));
                }
                if (nota.Ie != "" && nota.Ie != null)
                {
                    sql.Append(" ie = ?,");
                    parametros.Add(nota.Ie);
                }
                if (nota.Emitida != "" && nota.Emitida != null)
                {
                    sql.Append(" dhEmissao = ?,");
                    parametros.Add(nota.Emitida);
                }
                if (nota.ValorNF != "" && nota.ValorNF != null)
                {
                    sql.Append(" Valor = ?,");
                    parametros.Add(nota.ValorNF);
                }
                if (nota.Protocolo != "" && nota.Protocolo != null)
                {
                    sql.Append(" Protocolo = ?");
                    parametros.Add(nota.Protocolo);
                }
                // OperacaoNaoRealizada also hides the row by setting exibir = 'N'. A comma is
                // prepended only when earlier clauses exist; Protocolo's clause has no trailing
                // comma, so the event clause supplies the separator after it.
                if (nota.UltimoEventoCodigo > 0)
                {
                    if (nota.UltimoEventoCodigo == ETipoEvento.OperacaoNaoRealizada)
                        sql.Append(((sql.ToString() != "" ? "," : "") + " exibir = 'N'"));
                    sql.Append(((sql.ToString() != "" ? "," : "") + "ultimoEventocodigo = " + ((int)nota.UltimoEventoCodigo).ToString()));
                }
                sql.Append(" WHERE Chave = ?");
                parametros.Add(nota.Chave);

                // The "UPDATE Manifestonfe SET" prefix is added only here, after all clauses are
                // built, and the key is added last to match the WHERE marker.
                _bancoDeDados.Atualizar("UPDATE Manifestonfe SET " + sql, _empresa, parametros.ToArray());
            }
            // The parameterised Inserir and Atualizar clear _ErroSQL before running, so a non-null
            // value here comes from this save.
            if (_bancoDeDados._ErroSQL != null)
                throw new Exception(_bancoDeDados._ErroSQL);

            return true;
        }

        /// <summary>
        /// Stores one downloaded document under its NSU, together with its key, schema name and XML
        /// text. Single quotes become three backticks. The regex removes one #, {, }, (, ) or &amp;
        /// that sits just before the &gt; of an opening or closing tag name, so &lt;tag&amp;&gt;
        /// becomes &lt;tag&gt;. Always returns true, and errors stay in _ErroSQL.
        /// </summary>
        public bool SalvarEvento(NotaFiscalEletronica notaFiscal)
        {
            StringBuilder sql = new StringBuilder();
            string xml = notaFiscal.XML.Replace("'", "```").ToString();
            xml = Regex.Replace(xml, @"(?<=\<\w+)[#\{\}\(\)\&](?=\>)|(?<=\</\w+)[#\{\}\(\)\&](?=\>)", "");

            sql.Append("INSERT INTO manifestonfe_nsu SET");
            sql.Append("  NSU = ?");
            sql.Append(", Chave = ?");
            sql.Append(", Tipo = ?");
            sql.Append(", Arquivo = ?");

            _bancoDeDados.Inserir(sql.ToString(), _empresa, notaFiscal.NSU.ToString(), notaFiscal.Chave, notaFiscal.Schema, xml);
            return true;
        }

        /// <summary>
        /// Same statement as SalvarCSitNFe: sets the event code for one key, and errors are left in
        /// _ErroSQL.
        /// </summary>
        public void SalvarEventoUltimoEvento(string chave, ETipoEvento evento)
        {
            string sql = "" +
                         "UPDATE Manifestonfe SET " +
                         " ultimoEventocodigo = " + ((int)evento).ToString() +
                         " WHERE chave = ?";

            _bancoDeDados.Atualizar(sql, _empresa, chave);
        }

        public void ManifestoSalvarLogsDeEventos(string evento, string retornoDoEvento)
        {
        }

        public bool SalvarCSitNFe(string chave, ETipoEvento evento)
        {
            string sql = "" +
                         "UPDATE Manifestonfe SET " +
                         " ultimoEventocodigo = " + ((int)evento).ToString() +
                         " WHERE chave = ?";

            _bancoDeDados.Atualizar(sql, _empresa, chave);
            return true;
        }
    }
}
