/*
 * Reads and writes the tables behind a fiscal point-of-sale data source through one shared Banco
 * connection. Reads cover company data, stock balances, sales movements, the REG02–REG07 records
 * and ECF registrations, and each is mapped onto a POCO. Writes record XML submission results and
 * processing status. Each method builds its SQL as a string and runs it through Selecao,
 * SelecaoPorDataTable, Inserir or Atualiza. Text placed inside quotes goes through Escapa, and
 * dates are written as yyyy-MM-dd. Many aggregate readers catch every exception and return 0, so a
 * zero can mean an empty sum, a NULL result or a failed query.
 */
using BancoDeDados.Base;
using BancoDeDados.Interfaces;
using BancoDeDados.POCO;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Globalization;
using System.Text;

namespace BancoDeDados
{
    /// <summary>
    /// This class wraps a single connection to the RALTERO DSN, which is opened in the constructor
    /// and closed in Dispose. Every query is assembled as literal SQL text, and filters arrive as
    /// raw clauses.
    /// </summary>
    public class RALTERO_Banco : IBancoExtensao, IDisposable
    {
        /// <summary>
        /// Set only by Reg05_SelecaoRegistro, Reg06_SelecaoRegistro, Reg07_SelecaoRegistro and
        /// CadECF_SelecaoRegistro, just before they return null. It is never cleared, so it keeps
        /// the message from the last such failure. Read it only right after one of those calls has
        /// returned null.
        /// </summary>
        public string _Erro { get; protected set; }
        /// <summary>
        /// Every method in the class works through this single Banco instance. The field
        /// initializer runs before the constructor body, so the instance exists when the
        /// constructor configures and opens it.
        /// </summary>
        Banco _Banco = new Banco();
        public RALTERO_Banco()
        {
            // The ODBC connection string selects the RALTERO DSN. It is set before Conexao_Abre
            // opens the connection, and the bool that Conexao_Abre returns is not checked here.
            _Banco.Conexao("DSN=RALTERO");
            _Banco.Conexao_Abre();
        }

        /// <summary>
        /// Doubles each backslash and each single quote, so O'Brien becomes O''Brien and a single
        /// backslash becomes two. A null input returns null, and concatenating null into a SQL
        /// string adds nothing, so the column ends up as the empty literal ''.
        /// </summary>
        private static string Escapa(string valor)
        {
            return valor?.Replace("\\", "\\\\").Replace("'", "''");
        }

        /// <summary>
        /// This is the only method that calls Conexao_Abre again before querying. If that call
        /// returns false, no query runs and an empty list comes back. Separators are stripped from
        /// the document numbers, so 12.345.678/0001-90 becomes 12345678000190.
        /// </summary>
        public IList<Empresa> Empresa_SelecaoRegistro(string where)
        {
            List<Empresa> lista = new List<Empresa>();

            if (_Banco.Conexao_Abre())
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT * FROM Empresa ");

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());

                while (reader.Read())
                {
                    Empresa registro = new Empresa
                    {
                        CNPJ_CPF = Convert.ToString(reader.GetString(reader.GetOrdinal("cnpj_cpf")).Replace("/", "").Replace(".", "").Replace("-", "")),
                        IE_RG = Convert.ToString(reader.GetString(reader.GetOrdinal("IE_RG")).Replace("/", "").Replace(".", "").Replace("-", "")),
                        NomeCertificado = reader.GetString(reader.GetOrdinal("NomeCertificado"))
                    };
                    lista.Add(registro);
                }
            }
            if (lista == null) throw new Exception("Não foi possivel carregar os dados da Empresa.");
            return lista;
        }

        /// <summary>
        /// The UPDATE has no WHERE clause, so every row in EMPRESA gets the same NomeCertificado.
        /// It is sent through Inserir, and the bool that Inserir returns is ignored.
        /// </summary>
        public void Empresa_SalvarCertificado(string thumbprint)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("UPDATE EMPRESA SET " + " NomeCertificado = '" + Escapa(thumbprint) + "'");
            _Banco.Inserir(sql.ToString());
        }

        /// <summary>
        /// Joins each stock balance row to its product through balancofinal.Codigo =
        /// produtos.codfabr. Only rows for the given date are kept, and only those with a non-zero
        /// quantity, ativo = 'S' and Sped_tipoItem = '00'. Rows come back sorted by description.
        /// Query or read errors are not caught.
        /// </summary>
        public List<Produto> Produto_SelecaoRegistro(DateTime DataRefencia)
        {
            List<Produto> lista = new List<Produto>();

            StringBuilder sql = new StringBuilder();

            decimal qntd = Produto_QuantidadeBalancoFinal(" WHERE dataBalanco = '" + DataRefencia.ToString("yyyy-MM-dd") + "' ");

            sql.Append("SELECT B.Codigoint, B.codfabr, B.descricao, B.cest, B.ClassFiscal, A.Quantidade, B.unidade, B.venda, B.codicms,B.IPPT,B.CST2 FROM balancofinal AS A INNER JOIN produtos AS B ON A.Codigo = B.codfabr");
            sql.Append(" WHERE A.Quantidade <> 0 AND A.DataBalanco = '" + DataRefencia.ToString("yyyy-MM-dd") + "' AND B.ativo = 'S' AND B.Sped_tipoItem = '00'");
            sql.Append(" ORDER BY B.descricao");
            OdbcDataReader reader = _Banco.Selecao(sql.ToString());

            while (reader.Read())
            {
                // This query carries no acquisition or ICMS-ST totals, so those fields start at
                // zero. Produto_Movsaient and Produto_Movsaient_Lista return those sums in
                // separate Produto objects, and the list version identifies each one by CodFabr.
                Produto produto = new Produto
                {
                    Codigoint = reader.GetInt32(reader.GetOrdinal("codigoint")),
                    CodFabr = reader.GetString(reader.GetOrdinal("CodFabr")),
                    Descricao = reader.GetString(reader.GetOrdinal("Descricao")),
                    CodigoCEST = reader.GetString(reader.GetOrdinal("cest")),
                    CodigoNCM = reader.GetString(reader.GetOrdinal("classfiscal")),
                    Quantidade = reader.GetDecimal(reader.GetOrdinal("quantidade")),
                    QuantidadeTotalAquisicao = 0m,
                    Unidade = reader.GetString(reader.GetOrdinal("Unidade")),
                    ValorUnitario = reader.GetDecimal(reader.GetOrdinal("venda")),
                    ValorTotalAquisicao = 0m,
                    ValorTotalICMSDebitoFornecedor = 0m,
                    ValorBaseCalculoICMSST = 0m,
                    ValorTotalICMSST = 0m,
                    SituacaoTributaria = reader.GetString(reader.GetOrdinal("codicms")),
                    Aliquota = 0m,
                    IsArredondado = true,
                    IPPT = reader.GetString(reader.GetOrdinal("IPPT")),
                    CST2 = reader.GetString(reader.GetOrdinal("CST2"))
                };
                lista.Add(produto);
            }

            return lista;
        }

        /// <summary>
        /// Returns the quantidade of the last row the filter matches. It returns 0 when nothing
        /// matches or when any exception occurs.
        /// </summary>
        private decimal Produto_Quantidade(string where)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT quantidade FROM BalancoFinal ");
                sql.Append(where);

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());
                decimal qnt = 0m;
                while (reader.Read())
                {
                    qnt = reader.GetDecimal(reader.GetOrdinal("quantidade"));
                }
                return qnt;
            }
            catch
            {
                return 0m;
            }
        }
        /// <summary>
        /// Counts the balancofinal rows that match the filter. The filter is appended right after
        /// the table name, so it must start with the WHERE keyword, for example " WHERE dataBalanco
        /// = 'yyyy-MM-dd' ".
        /// </summary>
        public decimal Produto_QuantidadeBalancoFinal(string where)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT count(*) as Quantidade FROM balancofinal ");
                sql.Append(where);

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());
                decimal qnt = 0m;
                while (reader.Read())
                {
                    // The count is read as text, with the database's dot as the decimal point. Any
                    // failure returns 0.
                    qnt = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("Quantidade")), CultureInfo.InvariantCulture);
                }
                return qnt;
            }
            catch
            {
                return 0m;
            }
        }

        /// <summary>
        /// The where clause and then the oderby clause are appended in that order with no separator
        /// added. Each must therefore bring its own leading space and keyword.
        /// </summary>
        public decimal Produto_QuantidadeTotalAquisicao(string where, string oderby)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT sum(qtd_cx) as QuantidadeTotal FROM MovSaient ");
                sql.Append(where);
                sql.Append(oderby);

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());
                decimal qnt = 0m;
                while (reader.Read())
                {
                    // The sum is read as text and parsed with the invariant culture. Any exception,
                    // such as a NULL sum when no rows match, yields 0, so 0 means either no
                    // movement or a failure.
                    qnt = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("QuantidadeTotal")), CultureInfo.InvariantCulture);
                }
                return qnt;
            }
            catch
            {
                return 0m;
            }
        }

        /// <summary>
        /// The database does the division, summed vlr_tot_item over summed quantunit, so 150.00
        /// over 60 units gives 2.5. Without a GROUP BY in oderby there is one row. If oderby groups
        /// the rows, the loop keeps only the last group's value. Any read or parse failure returns
        /// 0.
        /// </summary>
        public decimal Produto_ValorUnitario(string where, string oderby)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT (sum(vlr_tot_item)/sum(quantunit)) as ValorUnitario FROM MovSaient ");
                sql.Append(where);
                sql.Append(oderby);

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());
                decimal valorUnitario = 0m;
                while (reader.Read())
                {
                    valorUnitario = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("ValorUnitario")), CultureInfo.InvariantCulture);
                }
                return valorUnitario;
            }
            catch
            {
                return 0m;
            }
        }
        /// <summary>
        /// Sums vlr_tot_item from MovSaient for the given filter and order text. The text result is
        /// parsed with the invariant culture, and any exception yields 0.
        /// </summary>
        public decimal Produto_ValorTotalAquisicao(string where, string oderby)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT sum(vlr_tot_item) as ValorTotalAquisicao FROM MovSaient ");
                sql.Append(where);
                sql.Append(oderby);

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());
                decimal valor = 0;
                while (reader.Read())
                {
                    if (reader.GetString(reader.GetOrdinal("ValorTotalAquisicao")) != null)
                    {
                        valor = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("ValorTotalAquisicao")), CultureInfo.InvariantCulture);
                    }
                    else
                    {
                        return 0;
                    }
                }
                return valor;
            }
            catch
            {
                return 0m;
            }
        }
        /// <summary>
        /// Sums basecalcst from MovSaient for the given filter. The result is parsed as
        /// invariant-culture text, and any exception yields 0.
        /// </summary>
        public decimal Produto_ValorBaseCalculoICMSST(string where, string oderby)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT sum(basecalcst) as ValorBaseCalculoICMSST FROM MovSaient ");
                sql.Append(where);
                sql.Append(oderby);

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());
                decimal valor = 0;
                while (reader.Read())
                {
                    valor = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("ValorBaseCalculoICMSST")), CultureInfo.InvariantCulture);
                }
                return valor;
            }
            catch
            {
                return 0m;
            }
        }
        /// <summary>
        /// Sums impostost from MovSaient for the given filter. The result is parsed as
        /// invariant-culture text, and any exception yields 0.
        /// </summary>
        public decimal Produto_ValorTotalICMSST(string where, string oderby)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT sum(impostost) as ValorTotalICMSST FROM MovSaient ");
                sql.Append(where);
                sql.Append(oderby);

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());
                decimal valor = 0;
                while (reader.Read())
                {
                    valor = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("ValorTotalICMSST")), CultureInfo.InvariantCulture);
                }
                return valor;
            }
            catch
            {
                return 0m;
            }
        }
        /// <summary>
        /// Sums impostoICMS from MovSaient for the given filter. The result is parsed as
        /// invariant-culture text, and any exception yields 0.
        /// </summary>
        public decimal Produto_ValorTotalICMSDebitoFornecedor(string where, string oderby)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT sum(impostoICMS) as valorTotalICMSDebitoFornecedor FROM MovSaient ");
                sql.Append(where);
                sql.Append(oderby);

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());
                decimal valor = 0;
                while (reader.Read())
                {
                    valor = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("valorTotalICMSDebitoFornecedor")), CultureInfo.InvariantCulture);
                }
                return valor;
            }
            catch
            {
                return 0m;
            }
        }
        /// <summary>
        /// Retorna a soma dos valores válidos da MovSaient
        /// ValorTotalAquisicao
        /// QuantidadeTotalAquisicao
        /// ValorTotalICMSDebitoFornecedor
        /// ValorBaseCalculoICMSST
        /// ValorTotalICMSST
        /// </summary>
        /// <param name="where"></param>
        /// <returns></returns>
        public Produto Produto_Movsaient(string where)
        {

            // One query returns all five sums in a single row for the filter. Only the read loop
            // is inside the try. A failure inside Selecao itself reaches the caller.
            StringBuilder sql = new StringBuilder();
            sql.Append(" SELECT sum(vlr_tot_item) as ValorTotalAquisicao,  sum(qtd_cx) as QuantidadeTotal,sum(impostoICMS) as valorTotalICMSDebitoFornecedor,sum(basecalcst) as ValorBaseCalculoICMSST,sum(impostost) as ValorTotalICMSST  FROM MovSaient ");
            sql.Append(where);

            OdbcDataReader reader = _Banco.Selecao(sql.ToString());

            Produto produto = new Produto();
            try
            {
                while (reader.Read())
                {
                    produto.ValorTotalAquisicao = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("ValorTotalAquisicao")), CultureInfo.InvariantCulture);
                    produto.QuantidadeTotalAquisicao = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("QuantidadeTotal")), CultureInfo.InvariantCulture);
                    produto.ValorTotalICMSDebitoFornecedor = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("valorTotalICMSDebitoFornecedor")), CultureInfo.InvariantCulture);
                    produto.ValorBaseCalculoICMSST = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("ValorBaseCalculoICMSST")), CultureInfo.InvariantCulture);
                    produto.ValorTotalICMSST = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("ValorTotalICMSST")), CultureInfo.InvariantCulture);
                }
            }
            catch
            {
                // Any parse failure, such as a NULL sum when no row matches, zeroes all five
                // fields. Values already read before the failing column are discarded too, so the
                // result is never partly filled.
                produto.ValorTotalAquisicao = 0m;
                produto.QuantidadeTotalAquisicao = 0m;
                produto.ValorTotalICMSDebitoFornecedor = 0;
                produto.ValorBaseCalculoICMSST = 0m;
                produto.ValorTotalICMSST = 0m;
            }

            return produto;
        }

        /// <summary>
        /// Retorna a soma dos valores válidos da MovSaient
        /// ValorTotalAquisicao
        /// QuantidadeTotalAquisicao
        /// ValorTotalICMSDebitoFornecedor
        /// ValorBaseCalculoICMSST
        /// ValorTotalICMSST
        /// CodFabr
        /// </summary>
        /// <param name="where"></param>
        /// <returns></returns>
        public List<Produto> Produto_Movsaient_Lista(string where)
        {

            // GROUP BY codigo is appended after the caller's filter, so the filter must not
            // contain its own GROUP BY or ORDER BY. Each group becomes one Produto with CodFabr
            // taken from codigo.
            StringBuilder sql = new StringBuilder();
            sql.Append(" SELECT sum(vlr_tot_item) as ValorTotalAquisicao,  sum(qtd_cx) as QuantidadeTotal,sum(impostoICMS) as valorTotalICMSDebitoFornecedor,sum(basecalcst) as ValorBaseCalculoICMSST,sum(impostost) as ValorTotalICMSST,codigo  FROM MovSaient ");
            sql.Append(where);
            sql.Append(" GROUP BY codigo");

            OdbcDataReader reader = _Banco.Selecao(sql.ToString());

            List<Produto> lstProduto = new List<Produto>();

            // The empty catch ends the loop at the first row that fails to parse and returns the
            // rows read so far. If the third group has a NULL sum, for example, two products come
            // back and no error is reported.
            try
            {

                while (reader.Read())
                {
                    Produto p = new Produto();
                    p.ValorTotalAquisicao = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("ValorTotalAquisicao")), CultureInfo.InvariantCulture);
                    p.QuantidadeTotalAquisicao = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("QuantidadeTotal")), CultureInfo.InvariantCulture);
                    p.ValorTotalICMSDebitoFornecedor = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("valorTotalICMSDebitoFornecedor")), CultureInfo.InvariantCulture);
                    p.ValorBaseCalculoICMSST = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("ValorBaseCalculoICMSST")), CultureInfo.InvariantCulture);
                    p.ValorTotalICMSST = Convert.ToDecimal(reader.GetString(reader.GetOrdinal("ValorTotalICMSST")), CultureInfo.InvariantCulture);
                    p.CodFabr = reader.GetString(reader.GetOrdinal("codigo"));
                    lstProduto.Add(p);
                }
            }
            catch
            {
            }

            return lstProduto;
        }

        /// <summary>
        /// Builds a MySQL-style INSERT ... SET statement. DataEnvioXML always takes today's date
        /// from the local clock. Protocolo and the XML text are escaped and written inline as
        /// literals, so the whole document becomes part of the statement text.
        /// </summary>
        public int Produto_EnvioEstoqueXML_Insert(RetornoEnvioXML estoqueXML)
        {

            StringBuilder sql = new StringBuilder();
            sql.Append("INSERT INTO estoquexml SET " + " ");
            sql.Append("  " + "DataReferencia = '" + estoqueXML.DataReferencia.ToString("yyyy-MM-dd") + "'");
            sql.Append(",  " + "DataEnvioXML = '" + DateTime.Now.ToString("yyyy-MM-dd") + "'");
            sql.Append(", " + "Protocolo = '" + Escapa(estoqueXML.Protocolo) + "'");
            sql.Append(", " + "XML = '" + Escapa(estoqueXML.Xml.ToString()) + "'");

            try
            {
                // These global settings are issued before the insert. If Atualiza throws, the
                // catch below wraps the error and the insert is never tried.
                _Banco.Atualiza("set global net_buffer_length=1000000;"); //Set buffer to 1mb
                _Banco.Atualiza("set global max_allowed_packet=1000000000;"); //Set maximum allowed to 1gb

                // After a successful insert, the highest id in EstoqueXML is returned as the new
                // record's id. UltimoID is used only if that query returns no row.
                if (_Banco.Inserir(sql.ToString()))
                {
                    OdbcDataReader reader = _Banco.Selecao("Select max(id) as  UltimoIDLocal FROM EstoqueXML");
                    while (reader.Read())
                    {
                        return reader.GetInt32(reader.GetOrdinal("UltimoIDLocal"));
                    }
                    return _Banco.UltimoID();
                }
                // This throw is inside the try, so the catch wraps it again. The caller sees "Erro
                // ao inserir registro!" with Código -2146233088, the HResult of a plain Exception,
                // and Mensagem "Falha ao inserir registro no banco."
                throw new Exception("Falha ao inserir registro no banco.");
            }
            catch (Exception ex)
            {
                throw new Exception("Erro ao inserir registro! \nCódigo :" + ex.HResult.ToString() + "\nMensagem : " + ex.Message);
            }
        }

        /// <summary>
        /// situacaoprocessamentocodigo is always reset to 0. Each other column is appended only
        /// when its value passes its check. Rows are matched by the numeric Id.
        /// </summary>
        public void Produto_EnvioEstoqueXML_Update(RetornoEnvioXML estoqueXML)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("UPDATE EstoqueXML SET situacaoprocessamentocodigo = 0 ");
            // PadLeft adds leading spaces and Trim then removes them along with any spaces the
            // value already had, so "  ABC " is stored as "ABC".
            sql.Append(estoqueXML.Protocolo != null ? ", Protocolo = '" + Escapa(estoqueXML.Protocolo.PadLeft(40).ToString().Trim()) + "'" : "");
            sql.Append(estoqueXML.Xml != "" ? ", XML = '" + Escapa(estoqueXML.Xml.ToString()) + "'" : "");
            // The date is compared through its current-culture text. It is skipped only when that
            // text equals the literal, which is how DateTime.MinValue prints under a dd/MM/yyyy
            // HH:mm:ss culture.
            sql.Append(estoqueXML.DataEnvioXml.ToString() != "01/01/0001 00:00:00" ? ", DataEnvioXML = '" + estoqueXML.DataEnvioXml.ToString("yyyy-MM-dd") + "'" : "");
            sql.Append(estoqueXML.HoraEnvioXml.ToString() != "" ? ", HoraEnvioXML = '" + estoqueXML.HoraEnvioXml.ToString("HH:mm:ss") + "'" : "");
            sql.Append(" WHERE ID = " + estoqueXML.Id.ToString() + "");
            _Banco.Atualiza(sql.ToString());
        }

        /// <summary>
        /// Only id and datareferencia are selected. GetOrdinal retries without case sensitivity
        /// when an exact match fails, so "Id" and "DataReferencia" find the lowercase columns.
        /// </summary>
        public List<RetornoEnvioXML> Produto_SelecaoEnvioEstoqueXML(string where)
        {
            List<RetornoEnvioXML> lista = new List<RetornoEnvioXML>();

            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT id, datareferencia FROM EstoqueXML ");
            sql.Append(where);
            OdbcDataReader reader = _Banco.Selecao(sql.ToString());

            while (reader.Read())
            {
                RetornoEnvioXML retorno = new RetornoEnvioXML
                {
                    DataReferencia = reader.GetDateTime(reader.GetOrdinal("DataReferencia")),
                    Id = reader.GetInt32(reader.GetOrdinal("Id"))
                };

                lista.Add(retorno);
            }
            return lista;
        }

        /// <summary>
        /// The three columns are built into an INSERT ... SET statement. The method returns true
        /// whatever Inserir reports, and only an exception signals failure.
        /// </summary>
        public bool ConsultaPendenciasDesenvolvedor_Insert(ConsultaPendenciasDesenvolvedor consulta)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("INSERT INTO Clientes_PendenciasBlocoX SET " + " ");

            sql.Append("  " + "IE ='" + Escapa(consulta.Ie) + "'");
            sql.Append(", " + "NomeEmpresarial = '" + Escapa(consulta.NomeEmpresarial) + "'");
            sql.Append(", " + "QuantidadePendencias = " + consulta.QuantidadePendencias.ToString());

            _Banco.Inserir(sql.ToString());
            return true;
        }

        /// <summary>
        /// TRUNCATE removes every row in the table. The method returns true whatever Atualiza
        /// reports.
        /// </summary>
        public bool ConsultaPendenciasDesenvolvedor_LimpaTabela()
        {
            _Banco.Atualiza("TRUNCATE  clientes_pendenciasblocox");
            return true;
        }

        /// <summary>
        /// Loads the rows into a DataTable instead of reading them through a reader, sorted by
        /// DataMov ascending. A DBNull in any numeric or date column makes Convert throw, and the
        /// exception reaches the caller.
        /// </summary>
        public IList<Reg02> Reg02_SelecaoRegistro(string where)
        {
            List<Reg02> lista = new List<Reg02>();

            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT * FROM REG02 ");
            sql.Append(where);
            sql.Append(" ORDER BY  DataMov ASC");

            System.Data.DataTable retorno = _Banco.SelecaoPorDataTable(sql.ToString());

            foreach (System.Data.DataRow row in retorno.Rows)
            {
                // DataEmissao joins the date part of DataEmissao with the HoraEmissao text, as in
                // "yyyy-MM-dd 14:35:10". A DBNull time prints as an empty string, which leaves the
                // date at midnight.
                Reg02 registro = new Reg02
                {
                    SerieImpressora = Convert.ToString(row["SerieImpressora"]),
                    CRZ = Convert.ToInt32(row["CRZ"]),
                    COO = Convert.ToInt32(row["COO"]),
                    CRO = Convert.ToInt32(row["CRO"]),
                    DataMovimentacao = Convert.ToDateTime(row["DataMov"]),
                    DataEmissao = Convert.ToDateTime(Convert.ToDateTime(row["DataEmissao"]).ToString("yyyy-MM-dd") + " " + row["HoraEmissao"]?.ToString()),
                    VendaBrutaDiaria = Convert.ToDecimal(row["VendaBrutaDiaria"]),
                    COOIni = Convert.ToInt32(row["COOIni"]),
                    COOFin = Convert.ToInt32(row["CooFin"]),
                    GTAtual = Convert.ToDecimal(row["GTAtual"]),
                    DigVerPaf = Convert.ToInt32(row["digverpaf"]),
                    NrECF = Convert.ToInt32(row["nrecf"]),
                    Protocolo = Convert.ToString(row["Protocolo"])
                };

                lista.Add(registro);
            }

            return lista;
        }

        public IList<Reg02> Reg02_SelecaoRegistrosPendentes(string where)
        {
            return null;
        }

        /// <summary>
        /// Sorted by DataMov descending. CRZ is read as a decimal and converted to int, and
        /// TotalizadorParcial has its padding trimmed.
        /// </summary>
        public IList<Reg03> Reg03_SelecaoRegistro(string where)
        {
            List<Reg03> lista = new List<Reg03>();

            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT * FROM REG03 ");
            sql.Append(where);
            sql.Append(" ORDER BY  DataMov DESC");

            OdbcDataReader reader = _Banco.Selecao(sql.ToString());

            while (reader.Read())
            {
                Reg03 registro = new Reg03
                {
                    SerieImpressora = reader.GetString(reader.GetOrdinal("SerieImpressora")),
                    DataMovimentacao = reader.GetDateTime(reader.GetOrdinal("DataMov")),
                    CRZ = Convert.ToInt32(reader.GetDecimal(reader.GetOrdinal("CRZ"))),
                    TotalizadorParcial = reader.GetString(reader.GetOrdinal("TotalizadorParcial")).Trim(),
                    ValorAcumulado = reader.GetDecimal(reader.GetOrdinal("ValorAcumulado")),
                    DigVerPaf = reader.GetInt32(reader.GetOrdinal("digverpaf")),
                    NrECF = reader.GetInt32(reader.GetOrdinal("nrecf")),
                };

                lista.Add(registro);
            }

            return lista;
        }

        /// <summary>
        /// Sorted by COO. The ValorTotalAliq property is filled from the ValorTotalLiq column.
        /// </summary>
        public IList<Reg04> Reg04_SelecaoRegistro(string where)
        {
            List<Reg04> lista = new List<Reg04>();

            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT * FROM REG04 ");
            sql.Append(where);
            sql.Append(" ORDER BY  COO ");

            OdbcDataReader reader = _Banco.Selecao(sql.ToString());

            while (reader.Read())
            {
                Reg04 registro = new Reg04
                {
                    SerieImpressora = reader.GetString(reader.GetOrdinal("SerieImpressora")),
                    DataMovimentacao = reader.GetDateTime(reader.GetOrdinal("DataMov")),
                    CCF = reader.GetInt32(reader.GetOrdinal("CCF")),
                    COO = reader.GetInt32(reader.GetOrdinal("COO")),
                    SubTotalDoc = reader.GetDecimal(reader.GetOrdinal("SubTotalDoc")),
                    Desconto = reader.GetDecimal(reader.GetOrdinal("Desconto")),
                    Acrescimo = reader.GetDecimal(reader.GetOrdinal("Acrescimo")),
                    ValorTotalAliq = reader.GetDecimal(reader.GetOrdinal("ValorTotalLiq")),
                    Cancelado = Convert.ToChar(reader.GetChar(reader.GetOrdinal("Cancelado"))),
                    NomeCliente = reader.GetString(reader.GetOrdinal("nomecliente")),
                    CnpjCpf = reader.GetString(reader.GetOrdinal("cnpj_cpf")),
                    DigVerPaf = reader.GetInt32(reader.GetOrdinal("digverpaf")),
                    NrECF = reader.GetInt32(reader.GetOrdinal("nrecf")),
                    OperadorId = reader.GetInt32(reader.GetOrdinal("Operador")),
                    OperadorNome = reader.GetString(reader.GetOrdinal("NomeOperador")),
                };

                lista.Add(registro);
            }

            return lista;
        }

        /// <summary>
        /// Groups REG05 by rate, series and date, and returns the results as Reg03 objects.
        /// TotalizadorParcial holds tx_icms and ValorAcumulado holds the summed ValorTotalLiquido,
        /// while CRZ, DigVerPaf and NrECF keep their defaults.
        /// </summary>
        public IList<Reg03> Reg05_SelecaoTotalizadoresParciais(string where)
        {
            List<Reg03> lista = new List<Reg03>();

            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT sum(ValorTotalLiquido) as ValorTotalLiquido,tx_icms,SerieImpressora,DataMov FROM REG05 ");
            sql.Append(where);
            sql.Append(" GROUP BY tx_icms, SerieImpressora,Datamov");

            OdbcDataReader reader = _Banco.Selecao(sql.ToString());

            while (reader.Read())
            {
                // The date becomes dd-MM-yyyy text and is parsed back with the current culture.
                // The round trip gives the same date only when that culture reads the day first.
                Reg03 registro = new Reg03
                {
                    SerieImpressora = reader.GetString(reader.GetOrdinal("SerieImpressora")),
                    DataMovimentacao = Convert.ToDateTime(reader.GetDate(reader.GetOrdinal("DataMov")).ToString("dd-MM-yyyy")),
                    TotalizadorParcial = reader.GetString(reader.GetOrdinal("Tx_Icms")),
                    ValorAcumulado = reader.GetDecimal(reader.GetOrdinal("ValorTotalLiquido"))
                };

                lista.Add(registro);
            }

            return lista;
        }

        /// <summary>
        /// Any failure, including one bad row, returns null and sets _Erro rather than returning a
        /// partial list. Callers must tell null apart from an empty result. Rows are sorted by COO
        /// and then by item number.
        /// </summary>
        public IList<Reg05> Reg05_SelecaoRegistro(string where)
        {
            try
            {
                List<Reg05> lista = new List<Reg05>();

                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT * FROM REG05 ");
                sql.Append(where);
                sql.Append(" ORDER BY  COO, numeroItem");

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());
                while (reader.Read())
                {
                    // These three columns are read as strings first so that a blank value can take
                    // a default: IAT becomes 'A', IPPT 'T' and Cancelado 'N'. Convert.ToChar needs
                    // exactly one character, so a value such as "AB" throws and the whole call
                    // returns null.
                    string iat = reader.GetString(reader.GetOrdinal("IAT"));
                    string ippt = reader.GetString(reader.GetOrdinal("IPPT"));
                    string cancelado = reader.GetString(reader.GetOrdinal("Cancelado"));
                    Reg05 registro = new Reg05
                    {
                        SerieImpressora = reader.GetString(reader.GetOrdinal("SerieImpressora")),
                        DataMovimentacao = Convert.ToDateTime(reader.GetDate(reader.GetOrdinal("DataMov")).ToString("dd-MM-yyyy") + " " + reader.GetString(reader.GetOrdinal("Horario"))),
                        COO = Convert.ToInt32(reader.GetDecimal(reader.GetOrdinal("COO"))),
                        CCF = Convert.ToInt32(reader.GetDecimal(reader.GetOrdinal("CCF"))),
                        NumeroItem = reader.GetInt32(reader.GetOrdinal("NumeroItem")),
                        CodigoProduto = reader.GetString(reader.GetOrdinal("CodigoProd")),
                        Descricao = reader.GetString(reader.GetOrdinal("descricao")),
                        Quantidade = reader.GetDecimal(reader.GetOrdinal("Quantidade")),
                        Unidade = reader.GetString(reader.GetOrdinal("Unidade")),
                        ValorUnitario = reader.GetDecimal(reader.GetOrdinal("ValorUnitario")),
                        ValortotalLiquido = reader.GetDecimal(reader.GetOrdinal("ValorTotalLiquido")),
                        TxICMS = reader.GetString(reader.GetOrdinal("Tx_ICMS")),
                        IAT = string.IsNullOrWhiteSpace(iat) ? 'A' : Convert.ToChar(iat),
                        IPPT = string.IsNullOrWhiteSpace(ippt) ? 'T' : Convert.ToChar(ippt),
                        Cancelado = string.IsNullOrWhiteSpace(cancelado) ? 'N' : Convert.ToChar(cancelado),
                        CST = reader.GetString(reader.GetOrdinal("cst")),
                        CFOP = reader.GetString(reader.GetOrdinal("cfop")),
                        CSTPIS = reader.GetString(reader.GetOrdinal("cstpis")),
                        ValorPis = reader.GetDecimal(reader.GetOrdinal("valorpis")),
                        ValorCofins = reader.GetDecimal(reader.GetOrdinal("valorcofins")),
                        DigVerPaf = reader.GetInt32(reader.GetOrdinal("digverpaf")),
                        NrECF = reader.GetInt32(reader.GetOrdinal("nrecf")),
                        Desconto = reader.GetDecimal(reader.GetOrdinal("desconto")),
                    };

                    lista.Add(registro);
                }

                return lista;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// A non-empty groupby replaces the default ORDER BY. Each returned product then needs
        /// three more queries, so one result row costs four round trips.
        /// </summary>
        public IList<Reg05> Reg05_SelecaoRegistroSUM(string where, string groupby)
        {
            List<Reg05> lista = new List<Reg05>();

            StringBuilder sql = new StringBuilder();
            sql.Append("SELECT Descricao, CodigoProd, Cest, Classfiscal, unidade, sum(acrescimo) as acrescimo, sum(Desconto) as Desconto, sum(DescontoNoItem) as DescontoNoItem FROM reg05 ");
            sql.Append(where);
            sql.Append(groupby.Length > 0 ? groupby : " ORDER BY  COO, numeroItem");


            OdbcDataReader reader = _Banco.Selecao(sql.ToString());
            while (reader.Read())
            {
                Reg05 registro = new Reg05
                {
                    Descricao = reader.GetString(reader.GetOrdinal("descricao")),
                    CodigoProduto = reader.GetString(reader.GetOrdinal("CodigoProd")),
                    Cest = reader.GetString(reader.GetOrdinal("cest")),
                    Classfiscal = reader.GetString(reader.GetOrdinal("classfiscal")),
                    Unidade = reader.GetString(reader.GetOrdinal("Unidade")),
                    Desconto = reader.GetDecimal(reader.GetOrdinal("desconto")),
                    DescontoNoItem = reader.GetDecimal(reader.GetOrdinal("DescontoNoItem")),
                    Acrescimo = reader.GetDecimal(reader.GetOrdinal("acrescimo")),
                };
                // The caller's filter must already begin with WHERE because " AND ..." is appended
                // to it. For example, " WHERE nrecf = 1" becomes " WHERE nrecf = 1 AND CodigoProd
                // = '789' AND CANCELADO = 'N'". Cancelled and non-cancelled items are totalled
                // separately.
                registro.Quantidade = Reg05_SelecaoRegistroQuantidade(where + " AND CodigoProd = '" + Escapa(registro.CodigoProduto) + "' AND CANCELADO = 'N'");
                registro.ValortotalLiquido = Reg05_SelecaoRegistroCanceladoSUM(where + " AND CodigoProd = '" + Escapa(registro.CodigoProduto) + "' AND CANCELADO = 'N'");
                registro.ValorCancelado = Reg05_SelecaoRegistroCanceladoSUM(where + " AND CodigoProd = '" + Escapa(registro.CodigoProduto) + "' AND CANCELADO <> 'N'");

                lista.Add(registro);
            }

            return lista;
        }

        /// <summary>
        /// Reads the first row only. A NULL sum when no rows match makes GetDecimal throw, and the
        /// catch turns that into 0.
        /// </summary>
        public decimal Reg05_SelecaoRegistroQuantidade(string where)
        {
            try
            {
                OdbcDataReader reader = _Banco.Selecao("SELECT Sum(quantidade) as quantidade FROM reg05 " + where);

                return reader.Read() ? reader.GetDecimal(reader.GetOrdinal("quantidade")) : 0m;
            }
            catch { return 0m; }
        }

        /// <summary>
        /// Each line counts as Valortotalliquido + acrescimo - desconto, so 100 + 5 - 10 adds 95.
        /// The caller's filter decides whether cancelled or non-cancelled lines are summed. A NULL
        /// sum or any error yields 0.
        /// </summary>
        public decimal Reg05_SelecaoRegistroCanceladoSUM(string where)
        {
            try
            {
                OdbcDataReader reader = _Banco.Selecao("SELECT Sum(Valortotalliquido + acrescimo - desconto) as TotalCancelado FROM reg05 " + where);

                return reader.Read() ? reader.GetDecimal(reader.GetOrdinal("TotalCancelado")) : 0m;
            }
            catch { return 0m; }
        }

        /// <summary>
        /// Returns one entry for each distinct tx_icms in the filtered rows, each built with
        /// Reg03's string constructor. Errors are not caught.
        /// </summary>
        public IList<Reg03> Reg05_SelecaoRegistroTX_ICMS(string where)
        {
            List<Reg03> lista = new List<Reg03>();

            OdbcDataReader reader = _Banco.Selecao("SELECT tx_icms FROM REG05 " + where + " group by tx_icms ");

            while (reader.Read())
                lista.Add(new Reg03(reader.GetString(reader.GetOrdinal("Tx_ICMS"))));

            return lista;
        }

        /// <summary>
        /// DataMovimentacao is built by joining the DataMov and HoraMov text values and parsing the
        /// result with the current culture. Any failure returns null and sets _Erro.
        /// </summary>
        public IList<Reg06> Reg06_SelecaoRegistro(string where)
        {
            List<Reg06> lista = new List<Reg06>();

            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT * FROM REG06 ");
                sql.Append(where);
                sql.Append(" ORDER BY  COO");

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());

                while (reader.Read())
                {
                    Reg06 registro = new Reg06
                    {
                        SerieImpressora = reader.GetString(reader.GetOrdinal("SerieImpressora")),
                        DataMovimentacao = Convert.ToDateTime(reader.GetString(reader.GetOrdinal("DataMov")) + " " + reader.GetString(reader.GetOrdinal("HoraMov"))),
                        COO = reader.GetInt32(reader.GetOrdinal("COO")),
                        GNF = reader.GetInt32(reader.GetOrdinal("GNF")),
                        GRG = reader.GetInt32(reader.GetOrdinal("GRG")),
                        CDC = reader.GetInt32(reader.GetOrdinal("CDC")),
                        CodigoOperacao = reader.GetString(reader.GetOrdinal("CodigoOper")),
                        DigVerPaf = reader.GetInt32(reader.GetOrdinal("digverpaf")),
                        NrECF = reader.GetInt32(reader.GetOrdinal("nrecf")),
                        Transmitido = reader.GetString(reader.GetOrdinal("Trasmitido")),
                    };

                    lista.Add(registro);
                }
                return lista;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Most fields are read by position, 0 to 11, from SELECT *. Their meaning therefore
        /// depends on REG07's physical column order, and only Trasmitido is looked up by name. Any
        /// failure returns null and sets _Erro.
        /// </summary>
        public IList<Reg07> Reg07_SelecaoRegistro(string where)
        {
            List<Reg07> lista = new List<Reg07>();

            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT * FROM REG07 ");
                sql.Append(where);
                sql.Append(" ORDER BY  COO");

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());

                while (reader.Read())
                {
                    Reg07 registro = new Reg07
                    {
                        SerieImpressora = reader.GetString(0),
                        DataMovimentacao = reader.GetDateTime(1),
                        COO = reader.GetInt32(2),
                        CCF = reader.GetInt32(3),
                        GNF = reader.GetInt32(4),
                        MeiosDePagamento = reader.GetString(5),
                        ValorPago = reader.GetDecimal(6),
                        Cancelado = Convert.ToChar(reader.GetString(7)),
                        DigVerPaf = reader.GetInt32(8),
                        NrECF = reader.GetInt32(9),
                        OperadorId = reader.GetInt32(10),
                        OperadorNome = reader.GetString(11),
                        Transmitido = reader.GetString(reader.GetOrdinal("Trasmitido")),
                    };

                    lista.Add(registro);
                }
                return lista;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        public IList<CadECF> CadECF_SelecaoRegistro(string where)
        {
            try
            {
                List<CadECF> lista = new List<CadECF>();

                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT * FROM CADECF ");
                sql.Append(where);

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());

                while (reader.Read())
                {
                    // Installation and registration moments come from a date column plus a time
                    // column, with the TimeSpan added to the date. dataestanter and horaestanter
                    // are stored as text and parsed with the current culture.
                    CadECF registro = new CadECF
                    {
                        Fabricante = reader.GetString(reader.GetOrdinal("Fabricante")),
                        Modelo = reader.GetString(reader.GetOrdinal("Modelo")),
                        Serie = reader.GetString(reader.GetOrdinal("Serie")),
                        TipoECF = reader.GetString(reader.GetOrdinal("TipoECF")),
                        MfAdicional = reader.GetString(reader.GetOrdinal("MF_Adicional")),
                        NrPropr = reader.GetInt32(reader.GetOrdinal("NrPropr")),
                        VersaoSB = reader.GetString(reader.GetOrdinal("VersaoSB")),
                        DataInstSBHoraInstSB = reader.GetDate(reader.GetOrdinal("DataInstSB")).Add(reader.GetTime(reader.GetOrdinal("HoraInstSB"))),
                        DataCadECFHoraCadECF = reader.GetDate(reader.GetOrdinal("DataCadECF")).Add(reader.GetTime(reader.GetOrdinal("HoraCadECF"))),
                        CNPJUsuario = reader.GetString(reader.GetOrdinal("CNPJUsuario")),
                        InscEst = reader.GetString(reader.GetOrdinal("InscEst")),
                        PrefixoArquivo = reader.GetString(reader.GetOrdinal("PrefixoArquivo")),
                        CRO = reader.GetDecimal(reader.GetOrdinal("CRO")),
                        NrECF = reader.GetInt32(reader.GetOrdinal("NrECF")),
                        DataestanterHoraestanter = Convert.ToDateTime(reader.GetString(reader.GetOrdinal("dataestanter")) + " " + reader.GetString(reader.GetOrdinal("horaestanter"))),
                        Digverpaf = reader.GetInt32(reader.GetOrdinal("digverpaf"))
                    };
                    lista.Add(registro);
                }
                return lista;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// The row is identified by CRZ together with SerieImpressora. DataEnvio supplies both the
        /// date column and the time column.
        /// </summary>
        public void Reg02_Atualiza_EnvioXML(Reg02 registrosimpressora02)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("UPDATE reg02 ");
            sql.Append("SET Protocolo = '" + Escapa(registrosimpressora02.Protocolo) + "', Saida = '" + Escapa(registrosimpressora02.Saida) + "', DataEnvioXML = '" + registrosimpressora02.DataEnvio.ToString("yyyy-MM-dd") + "', HoraEnvioXML = '" + registrosimpressora02.DataEnvio.ToString("HH:mm:ss") + "', SituacaoProcessamentoCodigo = " + registrosimpressora02.SituacaoProcessamentoCodigo.ToString() + " , Mensagem = '" + Escapa(registrosimpressora02.Mensagem) + "'");
            sql.Append(" WHERE CRZ = " + registrosimpressora02.CRZ.ToString() + " AND SerieImpressora = '" + Escapa(registrosimpressora02.SerieImpressora) + "'");
            _Banco.Atualiza(sql.ToString());
        }
        /// <summary>
        /// Protocolo is written only when it is not an empty string. A null Protocolo passes that
        /// check, and because Escapa returns null, an empty protocol is written.
        /// </summary>
        public void Reg02_Atualiza_Consulta(Reg02 registrosimpressora02)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("UPDATE reg02 ");
            sql.Append("SET Mensagem = '" + Escapa(registrosimpressora02.Mensagem) + "' ,SituacaoProcessamentoCodigo = " + registrosimpressora02.SituacaoProcessamentoCodigo.ToString());
            sql.Append(registrosimpressora02.Protocolo != "" ? ", protocolo = '" + Escapa(registrosimpressora02.Protocolo) + "' " : " ");
            sql.Append(" WHERE CRZ = " + registrosimpressora02.CRZ.ToString() + " AND SerieImpressora = '" + Escapa(registrosimpressora02.SerieImpressora) + "'");

            _Banco.Atualiza(sql.ToString());
        }
        /// <summary>
        /// Atualiza o desconto do reg005
        /// </summary>
        /// <param name="registro05"></param>
        public void Reg05_Atualiza_Registro(Reg05 registro05)
        {
            // Updates the desconto of a single REG05 item, identified by series, COO and item
            // number.
            StringBuilder sql = new StringBuilder();
            sql.Append("UPDATE reg05 SET");
            // Math.Round uses banker's rounding by default, so 1.005 becomes 1.00 and 1.015
            // becomes 1.02. Replacing the comma with a dot keeps the literal valid under a
            // comma-decimal culture, so "12,35" is written as 12.35.
            sql.Append(" desconto = '" + Math.Round(registro05.Desconto, 2).ToString().Replace(",", ".") + "'");
            sql.Append(" WHERE SerieImpressora = '" + Escapa(registro05.SerieImpressora) + "' AND coo = " + registro05.COO.ToString() + " AND NumeroItem = " + registro05.NumeroItem.ToString());

            _Banco.Atualiza(sql.ToString());
        }

        /// <summary>
        /// The UPDATE has no WHERE clause, so every row of ConfigGeral receives the value. The
        /// result of Inserir is ignored.
        /// </summary>
        public void SalvarCertificado(string thumbprint)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("UPDATE ConfigGeral SET " + " NomeCertificado = '" + Escapa(thumbprint) + "'");
            _Banco.Inserir(sql.ToString());
        }

        /// <summary>
        /// CRZ is written as a quoted literal. ValorAcumulado has its decimal comma replaced by a
        /// dot, so 1234,5 is written as 1234.5.
        /// </summary>
        public void Reg03_Inserir(Reg03 registro03)
        {
            StringBuilder sql = new StringBuilder();

            sql.Append("INSERT INTO reg03 SET ");
            sql.Append(" SerieImpressora = '" + Escapa(registro03.SerieImpressora) + "'");
            sql.Append(", DataMov = '" + registro03.DataMovimentacao.ToString("yyyy-MM-dd") + "'");
            sql.Append(", CRZ = '" + registro03.CRZ.ToString() + "'");
            sql.Append(", TotalizadorParcial = '" + Escapa(registro03.TotalizadorParcial) + "'");
            sql.Append(", ValorAcumulado = '" + registro03.ValorAcumulado.ToString().Replace(",", ".") + "'");

            _Banco.Inserir(sql.ToString());
        }

        /// <summary>
        /// Closes the shared connection. Apart from Empresa_SelecaoRegistro, no method reopens it,
        /// so the others depend on the connection the constructor opened.
        /// </summary>
        public void Dispose()
        {
            _Banco.Conexao_Fecha();
        }

        /// <summary>
        /// The set and where texts are joined with no separator between them, so the where text
        /// must begin with a space. For example, "SET tx_icms = 'x'" followed by " WHERE coo = 1"
        /// makes one valid statement.
        /// </summary>
        public void Reg05_Atualiza_ICMS(string set, string where)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("UPDATE reg05 ");
            sql.Append(set);
            sql.Append(where);
            _Banco.Atualiza(sql.ToString());
        }

        public decimal Reg03_TotalVendaBrutaSUM(string where)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                // The excluded totalizers depend on whether a filter was given. A non-empty filter
                // must begin with WHERE and has eight codes excluded. An empty filter becomes
                // WHERE Totalizadorparcial NOT IN ('OPNF','AT'). A null filter throws inside the
                // try and returns 0.
                sql.Append("SELECT SUM(ValorAcumulado)  as Total FROM reg03 ");
                where += where.Length > 0 ? " AND Totalizadorparcial NOT IN ('FS1','IS1','NS1','Can-S','DS','AS','AT','OPNF')" : " Where Totalizadorparcial NOT IN ('OPNF','AT')";

                sql.Append(where);
                OdbcDataReader reader = _Banco.Selecao(sql.ToString());

                return reader.Read() ? reader.GetDecimal(reader.GetOrdinal("Total")) : 0m;
            }
            catch
            {
                return 0m;
            }
        }
        /// <summary>
        /// Retorna a venda bruta de reg05, soma somente de valores positivos(valortotalliquido+acrescimo+descontonoitem)
        /// </summary>
        /// <param name="where"></param>
        /// <returns></returns>
        public decimal Reg05_SelecaoTotalVendaBrutaSUM(string where)
        {
            // The query runs outside the try, so errors from Selecao reach the caller. Only a
            // failed read or a NULL sum returns 0. Adding descontonoitem back gives the gross
            // value, so a net 90 with a 10 item discount counts as 100.
            OdbcDataReader reader = _Banco.Selecao("SELECT SUM(ValorTotalLiquido+acrescimo+descontonoitem) as Total FROM reg05 " + where);
            try
            {
                return reader.Read() ? reader.GetDecimal(reader.GetOrdinal("Total")) : 0m;
            }
            catch
            {
                return 0m;
            }
        }

        /// <summary>
        /// Returns the classfiscal of the first product whose codfabr matches. It returns
        /// "00000000" when no product matches or any error occurs.
        /// </summary>
        public string Produtos_NCM_Consulta(string codigoBarras)
        {
            try
            {
                StringBuilder sql = new StringBuilder();
                sql.Append("SELECT classfiscal FROM produtos ");
                sql.Append(" WHERE codfabr = '" + Escapa(codigoBarras) + "'");

                OdbcDataReader reader = _Banco.Selecao(sql.ToString());

                return reader.Read() ? reader.GetString(reader.GetOrdinal("classfiscal")) : "00000000";
            }
            catch { return "00000000"; }
        }

        /// <summary>
        /// Two separate statements set the same status and message, first on the EstoqueXML rows
        /// and then on the reg02 rows that carry this protocol. If the first Atualiza throws, reg02
        /// is left unchanged.
        /// </summary>
        public void Protocolo_Consulta(string protocolo, int situacaoProcessamentoCodigo, string mensagem)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("UPDATE EstoqueXML SET ");
            sql.Append(" situacaoProcessamentoCodigo = " + situacaoProcessamentoCodigo.ToString());
            sql.Append(", mensagem = '" + Escapa(mensagem) + "'");
            sql.Append(" WHERE protocolo = '" + Escapa(protocolo) + "'");
            _Banco.Atualiza(sql.ToString());

            sql = new StringBuilder();
            sql.Append("UPDATE reg02 SET ");
            sql.Append(" situacaoProcessamentoCodigo = " + situacaoProcessamentoCodigo.ToString());
            sql.Append(", mensagem = '" + Escapa(mensagem) + "'");
            sql.Append(" WHERE protocolo = '" + Escapa(protocolo) + "'");
            _Banco.Atualiza(sql.ToString());
        }
    }
}
