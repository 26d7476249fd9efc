/*
 * Runs hand-built SQL text over one ODBC connection to the ECF data source and maps the rows into
 * Reg02 to Reg07, CadECF and Empresa objects. The connection opens in the constructor and closes
 * in Dispose, so an instance is created, used, then disposed. Each reader joins a fixed SELECT
 * prefix, the caller's raw where fragment and a fixed ORDER BY or GROUP BY, then builds one object
 * per row. Most readers catch any exception, keep its message in _Erro and return null instead of
 * a list. Writers pass string values through Escapar, and three of the updates then log to vartemp
 * through InsertVarTemp.
 */
using System;
using System.Text;
using System.Data.Odbc;
using System.Collections.Generic;
using BancoDeDados.Base;
using BancoDeDados.POCO;
using BancoDeDados.Interfaces;

namespace BancoDeDados
{
    /// <summary>
    /// Every public method shares the single connection held in _Banco, so calls after Dispose have
    /// no open connection to run on.
    /// </summary>
    public class ECF_Banco : IBancoExtensao, IDisposable
    {
        /// <summary>
        /// Owns the connection for the object's whole lifetime; the constructor opens it and
        /// Dispose closes it.
        /// </summary>
        Banco _Banco = new Banco();

        /// <summary>
        /// Binds the ODBC data source name before opening, so a failure to connect is thrown here,
        /// at construction, rather than from a later query.
        /// </summary>
        public ECF_Banco()
        {
            _Banco.Conexao("DSN=ECF");
            _Banco.Conexao_Abre();
        }
        /// <summary>
        /// Only the catch blocks of the list readers and Empresa_SelecaoRegistro write this. A
        /// later successful call never clears it, so it keeps the message of the last failure seen.
        /// </summary>
        public string _Erro { get; protected set; }

        /// <summary>
        /// Stores the given SQL text as one row of vartemp. StringBuilder.Replace changes the
        /// caller's builder in place, so after this call the caller's text has every single quote
        /// doubled. Callers therefore run their own statement before logging it.
        /// </summary>
        public void InsertVarTemp(StringBuilder query)
        {
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append("INSERT INTO vartemp");
            strSQL.Append("(ComandoSQL)");
            strSQL.Append(" VALUES ");
            // Only single quotes are doubled here, unlike Escapar, which also doubles backslashes.
            // For example, the text SET a = 'x' is stored as SET a = ''x''.
            strSQL.Append("('" + query.Replace("'", "''").ToString() + "')");

            _Banco.Inserir(Convert.ToString(strSQL));
        }

        /// <summary>
        /// Writes one row with the INSERT ... SET column = value form; every value, numeric ones
        /// included, is sent as a quoted literal.
        /// </summary>
        public void Reg03_Inserir(Reg03 registro03)
        {
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append("INSERT INTO reg03 SET ");
            strSQL.Append(" SerieImpressora = '" + Escapar(registro03.SerieImpressora) + "'");
            strSQL.Append(", DataMov = '" + registro03.DataMovimentacao.ToString("yyyy-MM-dd") + "'");
            strSQL.Append(", CRZ = '" + registro03.CRZ.ToString() + "'");
            strSQL.Append(", TotalizadorParcial = '" + Escapar(registro03.TotalizadorParcial) + "'");
            // decimal.ToString() follows the current culture and never adds group separators, so
            // the only comma is the decimal one. For example, 1234,56 becomes 1234.56.
            strSQL.Append(", ValorAcumulado = '" + registro03.ValorAcumulado.ToString().Replace(",", ".") + "'");
            _Banco.Inserir(Convert.ToString(strSQL));
        }

        /// <summary>
        /// Reads the first configgeral row. The result of Read is not checked and there is no
        /// catch, so with no row, GetDateTime throws and the exception reaches the caller.
        /// </summary>
        public DateTime ObterDataDeInicioDoBlocoX()
        {
            string query = "SELECT BlocoX_Inicio FROM configgeral";

            OdbcDataReader dr = _Banco.Selecao(query);
            dr.Read();

            return dr.GetDateTime(dr.GetOrdinal("BlocoX_Inicio"));
        }

        /// <summary>
        /// The where argument is pasted between the table name and ORDER BY, so it must be empty or
        /// a complete clause that starts with WHERE.
        /// </summary>
        public IList<Reg02> Reg02_SelecaoRegistro(string where)
        {
            List<Reg02> listaregistrosimpressora02 = new List<Reg02>();

            try
            {
                StringBuilder strSQL = new StringBuilder();

                strSQL.Append("SELECT * FROM REG02 ");
                strSQL.Append(where);
                strSQL.Append(" ORDER BY  DataMov ASC");

                OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

                while (dr.Read())
                {
                    var registrosimpressora02 = new Reg02
                    {
                        SerieImpressora = dr.GetString(dr.GetOrdinal("SerieImpressora")),
                        CRZ = dr.GetInt32(dr.GetOrdinal("CRZ")),
                        COO = dr.GetInt32(dr.GetOrdinal("COO")),
                        CRO = dr.GetInt32(dr.GetOrdinal("CRO")),
                        DataMovimentacao = dr.GetDateTime(dr.GetOrdinal("DataMov")),
                        DataEmissao = Convert.ToDateTime(dr.GetString(dr.GetOrdinal("DataEmissao")) + " " + dr.GetString(dr.GetOrdinal("HoraEmissao"))),
                        VendaBrutaDiaria = dr.GetDecimal(dr.GetOrdinal("VendaBrutaDiaria")),
                        COOIni = dr.GetInt32(dr.GetOrdinal("COOIni")),
                        COOFin = dr.GetInt32(dr.GetOrdinal("CooFin")),
                        GTAtual = dr.GetDecimal(dr.GetOrdinal("GTAtual")),
                        DigVerPaf = dr.GetInt32(dr.GetOrdinal("digverpaf")),
                        NrECF = dr.GetInt32(dr.GetOrdinal("nrecf")),
                        Protocolo = dr.GetString(dr.GetOrdinal("Protocolo"))
                    };

                    listaregistrosimpressora02.Add(registrosimpressora02);
                }
                return listaregistrosimpressora02;
            }
            catch (Exception ex)
            {
                // Any failure, including a missing column or a NULL value that the typed getters
                // can't convert, drops every row read so far and returns null.
                _Erro = ex.Message;
                return null;
            }
        }
        /// <summary>
        /// Adds no filter of its own; whatever rows count as pending is decided entirely by the
        /// caller's where clause.
        /// </summary>
        public IList<Reg02> Reg02_SelecaoRegistrosPendentes(string where)
        {
            return Reg02_SelecaoRegistro(where);
        }

        /// <summary>
        /// Rows come newest first (DataMov DESC), unlike Reg02_SelecaoRegistro, which returns them
        /// oldest first.
        /// </summary>
        public IList<Reg03> Reg03_SelecaoRegistro(string where)
        {
            try
            {
                List<Reg03> listaRegistrosImpressora = new List<Reg03>();

                StringBuilder strSQL = new StringBuilder();

                strSQL.Append("SELECT * FROM REG03 ");
                strSQL.Append(where);
                strSQL.Append(" ORDER BY  DataMov DESC");

                OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

                while (dr.Read())
                {
                    var registrosimpressora03 = new Reg03
                    {
                        SerieImpressora = dr.GetString(dr.GetOrdinal("SerieImpressora")),
                        DataMovimentacao = dr.GetDateTime(dr.GetOrdinal("DataMov")),
                        CRZ = dr.GetInt32(dr.GetOrdinal("CRZ")),
                        TotalizadorParcial = dr.GetString(dr.GetOrdinal("TotalizadorParcial")),
                        ValorAcumulado = dr.GetDecimal(dr.GetOrdinal("ValorAcumulado")),
                        DigVerPaf = dr.GetInt32(dr.GetOrdinal("digverpaf")),
                        NrECF = dr.GetInt32(dr.GetOrdinal("nrecf"))
                    };

                    listaRegistrosImpressora.Add(registrosimpressora03);
                }

                return listaRegistrosImpressora;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        public IList<Reg04> Reg04_SelecaoRegistro(string where)
        {
            try
            {
                List<Reg04> listaRegistrosImpressora = new List<Reg04>();

                StringBuilder strSQL = new StringBuilder();

                strSQL.Append("SELECT * FROM REG04 ");
                strSQL.Append(where);
                strSQL.Append(" ORDER BY  COO ");

                OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

                while (dr.Read())
                {
                    var registrosimpressora04 = new Reg04
                    {
                        SerieImpressora = dr.GetString(dr.GetOrdinal("SerieImpressora")),
                        DataMovimentacao = dr.GetDateTime(dr.GetOrdinal("DataMov")),
                        CCF = dr.GetInt32(dr.GetOrdinal("CCF")),
                        COO = dr.GetInt32(dr.GetOrdinal("COO")),
                        SubTotalDoc = dr.GetDecimal(dr.GetOrdinal("SubTotalDoc")),
                        Desconto = dr.GetDecimal(dr.GetOrdinal("Desconto")),
                        Acrescimo = dr.GetDecimal(dr.GetOrdinal("Acrescimo")),
                        ValorTotalAliq = dr.GetDecimal(dr.GetOrdinal("ValorTotalLiq")),
                        Cancelado = Convert.ToChar(dr.GetChar(dr.GetOrdinal("Cancelado"))),
                        NomeCliente = dr.GetString(dr.GetOrdinal("nomecliente")),
                        CnpjCpf = dr.GetString(dr.GetOrdinal("cnpj_cpf")),
                        DigVerPaf = dr.GetInt32(dr.GetOrdinal("digverpaf")),
                        NrECF = dr.GetInt32(dr.GetOrdinal("nrecf")),
                        OperadorId = dr.GetInt32(dr.GetOrdinal("Operador")),
                        OperadorNome = dr.GetString(dr.GetOrdinal("NomeOperador"))
                    };
                    listaRegistrosImpressora.Add(registrosimpressora04);
                }
                return listaRegistrosImpressora;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Totals the item values in reg05 per tax rate, printer serial and day, and returns each
        /// group as a Reg03. Tx_ICMS becomes TotalizadorParcial and the sum becomes ValorAcumulado.
        /// The sum covers every item row the where clause lets through, cancelled ones included,
        /// unless the caller filters them out.
        /// </summary>
        public IList<Reg03> Reg05_SelecaoTotalizadoresParciais(string where)
        {
            try
            {
                List<Reg03> listaRegistrosImpressora = new List<Reg03>();

                StringBuilder strSQL = new StringBuilder();

                strSQL.Append("SELECT sum(ValorTotalLiquido) as ValorTotalLiquido,tx_icms,SerieImpressora,DataMov FROM REG05 ");
                strSQL.Append(where);
                strSQL.Append(" GROUP BY tx_icms, SerieImpressora,Datamov");

                OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

                while (dr.Read())
                {
                    var registrosimpressora03 = new Reg03
                    {
                        SerieImpressora = dr.GetString(dr.GetOrdinal("SerieImpressora")),
                        DataMovimentacao = Convert.ToDateTime(dr.GetDate(dr.GetOrdinal("DataMov")).ToString("dd-MM-yyyy")),
                        TotalizadorParcial = dr.GetString(dr.GetOrdinal("Tx_Icms")),
                        ValorAcumulado = dr.GetDecimal(dr.GetOrdinal("ValorTotalLiquido"))
                    };

                    listaRegistrosImpressora.Add(registrosimpressora03);
                }
                return listaRegistrosImpressora;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Items are ordered by COO and then by item number, so the items of one document come out
        /// together and in sequence.
        /// </summary>
        public IList<Reg05> Reg05_SelecaoRegistro(string where)
        {
            try
            {
                List<Reg05> listaRegistrosImpressora = new List<Reg05>();

                StringBuilder strSQL = new StringBuilder();

                strSQL.Append("SELECT * FROM REG05 ");
                strSQL.Append(where);
                strSQL.Append(" ORDER BY  COO, numeroItem");

                OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

                while (dr.Read())
                {
                    // These three flag columns are read as text first, so a blank value can be
                    // replaced by a default before it is turned into a char.
                    string strIAT = dr.GetString(dr.GetOrdinal("IAT"));
                    string strIPPT = dr.GetString(dr.GetOrdinal("IPPT"));
                    string strCancelado = dr.GetString(dr.GetOrdinal("Cancelado"));

                    var registrosimpressora05 = new Reg05
                    {
                        SerieImpressora = dr.GetString(dr.GetOrdinal("SerieImpressora")),
                        DataMovimentacao = Convert.ToDateTime(dr.GetDate(dr.GetOrdinal("DataMov")).ToString("dd-MM-yyyy") + " " + dr.GetString(dr.GetOrdinal("Horario"))),
                        COO = Convert.ToInt32(dr.GetDecimal(dr.GetOrdinal("COO"))),
                        CCF = Convert.ToInt32(dr.GetDecimal(dr.GetOrdinal("CCF"))),
                        NumeroItem = dr.GetInt32(dr.GetOrdinal("NumeroItem")),
                        CodigoProduto = dr.GetString(dr.GetOrdinal("CodigoProd")),
                        Descricao = dr.GetString(dr.GetOrdinal("descricao")),
                        Quantidade = dr.GetDecimal(dr.GetOrdinal("Quantidade")),
                        Unidade = dr.GetString(dr.GetOrdinal("Unidade")),
                        ValorUnitario = dr.GetDecimal(dr.GetOrdinal("ValorUnitario")),
                        ValortotalLiquido = dr.GetDecimal(dr.GetOrdinal("ValorTotalLiquido")),
                        TxICMS = dr.GetString(dr.GetOrdinal("Tx_ICMS")),
                        IAT = string.IsNullOrWhiteSpace(strIAT) ? 'A' : Convert.ToChar(strIAT),
                        IPPT = string.IsNullOrWhiteSpace(strIPPT) ? 'T' : Convert.ToChar(strIPPT),
                        Cancelado = string.IsNullOrWhiteSpace(strCancelado) ? 'N' : Convert.ToChar(strCancelado),
                        CST = dr.GetString(dr.GetOrdinal("cst")),
                        CFOP = dr.GetString(dr.GetOrdinal("cfop")),
                        CSTPIS = dr.GetString(dr.GetOrdinal("cstpis")),
                        ValorPis = dr.GetDecimal(dr.GetOrdinal("valorpis")),
                        ValorCofins = dr.GetDecimal(dr.GetOrdinal("valorcofins")),
                        DigVerPaf = dr.GetInt32(dr.GetOrdinal("digverpaf")),
                        NrECF = dr.GetInt32(dr.GetOrdinal("nrecf")),
                        Desconto = dr.GetDecimal(dr.GetOrdinal("desconto")),
                    };
                    listaRegistrosImpressora.Add(registrosimpressora05);
                }
                return listaRegistrosImpressora;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Sums quantity, discount and surcharge per product. The groupby text, if not empty, is
        /// appended in place of the default ORDER BY COO, numeroItem. Since the selected columns
        /// include both sums and plain columns, callers are expected to pass a GROUP BY there.
        /// </summary>
        public IList<Reg05> Reg05_SelecaoRegistroSUM(string where, string groupby)
        {
            List<Reg05> listaRegistrosImpressora = new List<Reg05>();

            try
            {
                StringBuilder strSQL = new StringBuilder();

                strSQL.Append("SELECT Descricao, CodigoProd, Cest, Classfiscal, sum(Quantidade) as Quantidade, unidade, sum(Desconto) as Desconto,sum(acrescimo) as acrescimo, sum(ValorTotalLiquido) as ValorTotalLiquido FROM reg05 ");
                strSQL.Append(where);
                // groupby must not be null; calling Length on null throws, and the catch below
                // then returns null.
                if (groupby.Length > 0)
                {
                    strSQL.Append(groupby);
                }
                else
                {
                    strSQL.Append(" ORDER BY  COO, numeroItem");
                }

                OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

                while (dr.Read())
                {
                    var registrosimpressora05 = new Reg05
                    {
                        Descricao = dr.GetString(dr.GetOrdinal("descricao")),
                        CodigoProduto = dr.GetString(dr.GetOrdinal("CodigoProd")),
                        Cest = dr.GetString(dr.GetOrdinal("cest")),
                        Classfiscal = dr.GetString(dr.GetOrdinal("classfiscal")),
                        Quantidade = dr.GetDecimal(dr.GetOrdinal("Quantidade")),
                        Unidade = dr.GetString(dr.GetOrdinal("Unidade")),
                        Desconto = dr.GetDecimal(dr.GetOrdinal("desconto")),
                        Acrescimo = dr.GetDecimal(dr.GetOrdinal("acrescimo")),
                    };

                    // The summed ValorTotalLiquido column is never read. Instead, each product
                    // gets two extra queries: one summing its non-cancelled items (N) and one
                    // summing its cancelled items (S or X). For example, items N 10.00 and S 4.00
                    // give ValortotalLiquido 10.00 and ValorCancelado 4.00. Both extra queries add
                    // AND conditions, so where must already hold a WHERE clause.
                    registrosimpressora05.ValortotalLiquido = Reg05_SelecaoRegistroCanceladoSUM(where + " AND CodigoProd = '" + Escapar(registrosimpressora05.CodigoProduto) + "'" + " AND CANCELADO IN ('N')");
                    registrosimpressora05.ValorCancelado = Reg05_SelecaoRegistroCanceladoSUM(where + " AND CodigoProd = '" + Escapar(registrosimpressora05.CodigoProduto) + "'" + " AND CANCELADO IN ('S','X')");
                    listaRegistrosImpressora.Add(registrosimpressora05);
                }
                return listaRegistrosImpressora;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }


        /// <summary>
        /// Sums ValorTotalLiquido over the rows that match the where clause. SQL SUM gives NULL
        /// when no row matches, so GetDecimal throws and the catch turns that case into 0, as it
        /// does any other error. No message is saved in _Erro.
        /// </summary>
        public decimal Reg05_SelecaoRegistroCanceladoSUM(string where)
        {
            try
            {
                StringBuilder strSQL = new StringBuilder();

                strSQL.Append("SELECT Sum(Valortotalliquido) as TotalCancelado FROM reg05 ");
                strSQL.Append(where);

                OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));
                decimal total = 0;

                while (dr.Read())
                {
                    // An aggregate with no GROUP BY returns one row, so the loop assigns only
                    // once.
                    total = dr.GetDecimal(dr.GetOrdinal("TotalCancelado"));
                }
                return total;
            }
            catch (Exception)
            {
                return 0;
            }
        }
        /// <summary>
        /// Lists the distinct tax rates in reg05 as Reg03 objects, with only TotalizadorParcial
        /// set. There is no catch here, so errors reach the caller.
        /// </summary>
        public IList<Reg03> Reg05_SelecaoRegistroTX_ICMS(string where)
        {
            List<Reg03> listaRegistrosImpressora = new List<Reg03>();

            StringBuilder strSQL = new StringBuilder();

            strSQL.Append("SELECT tx_icms FROM REG05 ");
            strSQL.Append(where);
            strSQL.Append(" group by tx_icms ");

            OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

            while (dr.Read())
            {
                var registrosimpressora03 = new Reg03
                {
                    TotalizadorParcial = dr.GetString(dr.GetOrdinal("Tx_ICMS"))
                };

                listaRegistrosImpressora.Add(registrosimpressora03);
            }
            return listaRegistrosImpressora;
        }

        public IList<Reg06> Reg06_SelecaoRegistro(string where)
        {
            List<Reg06> listaregistrosimpressora06 = new List<Reg06>();

            try
            {
                StringBuilder strSQL = new StringBuilder();

                strSQL.Append("SELECT * FROM REG06 ");
                strSQL.Append(where);
                strSQL.Append(" ORDER BY  COO");

                OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

                while (dr.Read())
                {
                    var registrosimpressora06 = new Reg06
                    {
                        SerieImpressora = dr.GetString(dr.GetOrdinal("SerieImpressora")),
                        DataMovimentacao = Convert.ToDateTime(dr.GetString(dr.GetOrdinal("DataMov")) + " " + dr.GetString(dr.GetOrdinal("HoraMov"))),
                        COO = dr.GetInt32(dr.GetOrdinal("COO")),
                        GNF = dr.GetInt32(dr.GetOrdinal("GNF")),
                        GRG = dr.GetInt32(dr.GetOrdinal("GRG")),
                        CDC = dr.GetInt32(dr.GetOrdinal("CDC")),
                        CodigoOperacao = dr.GetString(dr.GetOrdinal("CodigoOper")),
                        DigVerPaf = dr.GetInt32(dr.GetOrdinal("digverpaf")),
                        NrECF = dr.GetInt32(dr.GetOrdinal("nrecf")),
                        Transmitido = dr.GetString(dr.GetOrdinal("Trasmitido"))
                    };

                    listaregistrosimpressora06.Add(registrosimpressora06);
                }
                return listaregistrosimpressora06;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        public IList<Reg07> Reg07_SelecaoRegistro(string where)
        {
            List<Reg07> listaRegistrosImpressora = new List<Reg07>();

            try
            {
                StringBuilder strSQL = new StringBuilder();

                strSQL.Append("SELECT * FROM REG07 ");
                strSQL.Append(where);
                strSQL.Append(" ORDER BY  COO");

                OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

                while (dr.Read())
                {
                    // Fields 0 to 11 are read by position, so they depend on REG07's column order;
                    // only Trasmitido is looked up by name.
                    var registrosimpressora07 = new Reg07
                    {
                        SerieImpressora = dr.GetString(0),
                        DataMovimentacao = dr.GetDateTime(1),
                        COO = dr.GetInt32(2),
                        CCF = dr.GetInt32(3),
                        GNF = dr.GetInt32(4),
                        MeiosDePagamento = dr.GetString(5),
                        ValorPago = dr.GetDecimal(6),
                        Cancelado = Convert.ToChar(dr.GetString(7)),
                        DigVerPaf = dr.GetInt32(8),
                        NrECF = dr.GetInt32(9),
                        OperadorId = dr.GetInt32(10),
                        OperadorNome = dr.GetString(11),
                        Transmitido = dr.GetString(dr.GetOrdinal("Trasmitido"))
                    };

                    listaRegistrosImpressora.Add(registrosimpressora07);
                }
                return listaRegistrosImpressora;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// No ORDER BY is added, so rows come back in whatever order the data source gives.
        /// </summary>
        public IList<CadECF> CadECF_SelecaoRegistro(string where)
        {
            try
            {
                List<CadECF> listaRegistrosImpressora = new List<CadECF>();

                StringBuilder strSQL = new StringBuilder();

                strSQL.Append("SELECT * FROM CADECF ");
                strSQL.Append(where);

                OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

                while (dr.Read())
                {
                    var registrosimpressoraCadECF = new CadECF
                    {
                        Fabricante = dr.GetString(dr.GetOrdinal("Fabricante")),
                        Modelo = dr.GetString(dr.GetOrdinal("Modelo")),
                        Serie = dr.GetString(dr.GetOrdinal("Serie")),
                        TipoECF = dr.GetString(dr.GetOrdinal("TipoECF")),
                        MfAdicional = dr.GetString(dr.GetOrdinal("MF_Adicional")),
                        NrPropr = dr.GetInt32(dr.GetOrdinal("NrPropr")),
                        VersaoSB = dr.GetString(dr.GetOrdinal("VersaoSB")),
                        DataInstSBHoraInstSB = dr.GetDate(dr.GetOrdinal("DataInstSB")).Add(dr.GetTime(dr.GetOrdinal("HoraInstSB"))),
                        DataCadECFHoraCadECF = dr.GetDate(dr.GetOrdinal("DataCadECF")).Add(dr.GetTime(dr.GetOrdinal("HoraCadECF"))),
                        CNPJUsuario = dr.GetString(dr.GetOrdinal("CNPJUsuario")),
                        InscEst = dr.GetString(dr.GetOrdinal("InscEst")),
                        PrefixoArquivo = dr.GetString(dr.GetOrdinal("PrefixoArquivo")),
                        CRO = dr.GetDecimal(dr.GetOrdinal("CRO")),
                        NrECF = dr.GetInt32(dr.GetOrdinal("NrECF")),
                        DataestanterHoraestanter = Convert.ToDateTime(dr.GetString(dr.GetOrdinal("dataestanter")) + " " + dr.GetString(dr.GetOrdinal("horaestanter"))),
                        Digverpaf = dr.GetInt32(dr.GetOrdinal("digverpaf"))
                    };
                    listaRegistrosImpressora.Add(registrosimpressoraCadECF);
                }
                return listaRegistrosImpressora;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Reads every ConfigGeral row; the where parameter is not used in the query.
        /// </summary>
        public IList<Empresa> Empresa_SelecaoRegistro(string where)
        {
            List<Empresa> listaEmpresa = new List<Empresa>();

            try
            {
                StringBuilder strSQL = new StringBuilder();

                strSQL.Append("SELECT * FROM ConfigGeral ");

                OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

                while (dr.Read())
                {
                    var Empresa = new Empresa
                    {
                        IE_RG = Convert.ToString(dr.GetString(dr.GetOrdinal("IE_RG")).Replace("/", "").Replace(".", "").Replace("-", "")),
                        NomeCertificado = dr.GetString(dr.GetOrdinal("NomeCertificado")),
                    };

                    listaEmpresa.Add(Empresa);
                }
                return listaEmpresa;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// The caller's where decides the branch. If it is not empty, eight totalizer codes are
        /// left out with AND. If it is empty, a WHERE is added that leaves out only OPNF and AT.
        /// There is no catch, so errors reach the caller.
        /// </summary>
        public decimal Reg03_TotalVendaBrutaSUM(string where)
        {
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append("SELECT SUM(ValorAcumulado) as Total FROM reg03 ");
            where += where.Length > 0 ? @" AND Totalizadorparcial NOT IN ('FS1','IS1','NS1','Can-S','DS','AS','AT','OPNF')" : @" Where Totalizadorparcial NOT IN ('OPNF','AT')";
            strSQL.Append(where);

            OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

            // With no matching rows, SUM gives NULL and GetDecimal throws; the 0 branch is taken
            // only if Read itself returns false.
            return dr.Read() ? dr.GetDecimal(dr.GetOrdinal("Total")) : 0;
        }

        /// <summary>
        /// Sums the net item value plus the surcharge for each matching reg05 row.
        /// </summary>
        public decimal Reg05_SelecaoTotalVendaBrutaSUM(string where)
        {
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append("SELECT SUM(ValorTotalLiquido +acrescimo) as Total FROM reg05 ");
            strSQL.Append(where);

            // The query runs outside the try, so failures while running it reach the caller; only
            // reading the single result row falls back to 0.
            OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

            try
            {
                return dr.Read() ? dr.GetDecimal(dr.GetOrdinal("Total")) : 0;
            }
            catch
            {
                return 0;
            }
        }

        /// <summary>
        /// Looks up a product's classfiscal by its code, and returns a string of eight zeros when
        /// there is no match or the lookup fails.
        /// </summary>
        public string Produtos_NCM_Consulta(string codigoBarras)
        {
            try
            {
                StringBuilder strSQL = new StringBuilder();

                strSQL.Append("SELECT classfiscal FROM produtos ");
                strSQL.Append(" WHERE codigoProd = '" + Escapar(codigoBarras) + "'");

                OdbcDataReader dr = _Banco.Selecao(Convert.ToString(strSQL));

                return dr.Read() ? dr.GetString(dr.GetOrdinal("classfiscal")) : "00000000";
            }
            catch
            {
                return "00000000";
            }
        }

        /// <summary>
        /// Updates the reg02 row matched by CRZ and printer serial with the sending result, storing
        /// the send date and time in separate columns.
        /// </summary>
        public void Reg02_Atualiza_EnvioXML(Reg02 registrosimpressora02)
        {
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append("UPDATE reg02 ");
            strSQL.Append("SET Protocolo = '" + Escapar(registrosimpressora02.Protocolo) + "', Saida = '" + Escapar(registrosimpressora02.Saida) + "', DataEnvioXML = '" + registrosimpressora02.DataEnvio.ToString("yyyy-MM-dd") + "' , HoraEnvioXML = '" + registrosimpressora02.DataEnvio.ToString("HH:mm:ss") + "', SituacaoProcessamentoCodigo = " + registrosimpressora02.SituacaoProcessamentoCodigo.ToString());
            strSQL.Append(" WHERE CRZ = " + registrosimpressora02.CRZ.ToString() + " AND SerieImpressora = '" + Escapar(registrosimpressora02.SerieImpressora) + "'");

            // The update must run before InsertVarTemp, because that call doubles the quotes
            // inside strSQL in place.
            _Banco.Atualiza(Convert.ToString(strSQL));

            InsertVarTemp(strSQL);

            strSQL = new StringBuilder();
            // A new builder is used for the marker line, which names the table and the key of the
            // row just changed and is stored in vartemp after the SQL.
            strSQL.Append("*** Reg02, SerieImpressora = '" + Escapar(registrosimpressora02.SerieImpressora) + "' AND CRZ = " + registrosimpressora02.CRZ.ToString());

            InsertVarTemp(strSQL);

        }

        /// <summary>
        /// Stores the query result message and status for the reg02 row matched by CRZ and printer
        /// serial.
        /// </summary>
        public void Reg02_Atualiza_Consulta(Reg02 registrosimpressora02)
        {
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append("UPDATE reg02 ");
            strSQL.Append("SET Mensagem = '" + Escapar(registrosimpressora02.Mensagem) + "' ,SituacaoProcessamentoCodigo = " + registrosimpressora02.SituacaoProcessamentoCodigo.ToString());
            // An empty Protocolo leaves the stored protocol unchanged. A null one passes the test,
            // and since Escapar returns null, which adds nothing to the string, that case writes
            // protocolo = ''.
            strSQL.Append((registrosimpressora02.Protocolo != "") ? ", protocolo = '" + Escapar(registrosimpressora02.Protocolo) + "' " : " ");
            strSQL.Append(" WHERE CRZ = " + registrosimpressora02.CRZ.ToString() + " AND SerieImpressora = '" + Escapar(registrosimpressora02.SerieImpressora) + "'");

            _Banco.Atualiza(Convert.ToString(strSQL));

            InsertVarTemp(strSQL);

            strSQL = new StringBuilder();
            strSQL.Append("*** Reg02, SerieImpressora = '" + Escapar(registrosimpressora02.SerieImpressora) + "' AND CRZ = " + registrosimpressora02.CRZ.ToString());

            InsertVarTemp(strSQL);

        }

        /// <summary>
        /// Updates the discount and surcharge of one item, matched by printer serial, COO and item
        /// number, with both values rounded to two decimals. Unlike the reg02 updates, only the
        /// marker line goes to vartemp, not the UPDATE text.
        /// </summary>
        public void Reg05_Atualiza_Registro(Reg05 registro05)
        {
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append("UPDATE reg05 SET");
            // Math.Round on a decimal uses banker's rounding, so 1.005 becomes 1.00 and 1.015
            // becomes 1.02. The comma is then turned into a dot, as in the other writers.
            strSQL.Append("  desconto = '" + Math.Round(registro05.Desconto, 2).ToString().Replace(",", ".") + "'");
            strSQL.Append(", acrescimo = '" + Math.Round(registro05.Acrescimo, 2).ToString().Replace(",", ".") + "'");
            strSQL.Append(" WHERE SerieImpressora = '" + Escapar(registro05.SerieImpressora) + "' AND coo = " + registro05.COO.ToString() + " AND NumeroItem = " + registro05.NumeroItem.ToString());

            _Banco.Atualiza(Convert.ToString(strSQL));

            strSQL = new StringBuilder();
            strSQL.Append("*** Reg05, SerieImpressora = '" + Escapar(registro05.SerieImpressora) + "' AND coo = " + registro05.COO.ToString() + " AND NumeroItem = " + registro05.NumeroItem.ToString());

            InsertVarTemp(strSQL);
        }

        /// <summary>
        /// Runs an UPDATE through Inserir with no WHERE clause, so every ConfigGeral row gets the
        /// given thumbprint in NomeCertificado, the column that Empresa_SelecaoRegistro reads back.
        /// </summary>
        public void SalvarCertificado(string thumbprint)
        {
            StringBuilder strSQL = new StringBuilder();
            strSQL.Append("UPDATE ConfigGeral SET  NomeCertificado = '" + Escapar(thumbprint) + "'");
            _Banco.Inserir(Convert.ToString(strSQL));
        }

        /// <summary>
        /// Only closes the connection; readers returned earlier are not tracked or closed here.
        /// </summary>
        public void Dispose()
        {
            _Banco.Conexao_Fecha();
        }

        /// <summary>
        /// The set and where texts are joined with no space between them, so where should start
        /// with a space or with its own WHERE keyword.
        /// </summary>
        public void Reg05_Atualiza_ICMS(string set, string where)
        {
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append("UPDATE reg05 ");
            strSQL.Append(set);
            strSQL.Append(where);

            _Banco.Atualiza(Convert.ToString(strSQL));
        }

        /// <summary>
        /// Updates every reg02 row that has the given protocol, not just one row.
        /// </summary>
        public void Protocolo_Consulta(string protocolo, int situacaoProcessamentoCodigo, string mensagem)
        {
            StringBuilder strSQL = new StringBuilder();

            strSQL.Append("UPDATE reg02 SET ");
            strSQL.Append(" situacaoProcessamentoCodigo = " + situacaoProcessamentoCodigo.ToString());
            strSQL.Append(", mensagem = '" + Escapar(mensagem) + "'");
            strSQL.Append(" WHERE protocolo = '" + Escapar(protocolo) + "'");

            _Banco.Atualiza(Convert.ToString(strSQL));
        }

        /// <summary>
        /// Doubles backslashes and single quotes so that a value can sit inside a quoted SQL
        /// literal. For example, a\b'c becomes a\\b''c. A null input returns null, which adds
        /// nothing when joined into a string.
        /// </summary>
        private static string Escapar(string valor)
        {
            return valor == null ? null : valor.Replace("\\", "\\\\").Replace("'", "''");
        }

    }
}
