/*
 * Builds, checks, signs and stores the daily fiscal closing ("Redução Z") XML for one printer
 * serial and closing counter (CRZ), and also sends maintenance messages (cancel, reprocess), looks
 * up processing status and counts pending items. RequisitoLVIII runs the main chain in order: it
 * reconciles tax-rate totals between Reg05 item rows and Reg03 totals, then checks gross sales
 * across Reg02, Reg03 and Reg05, then builds the XML from those tables, signs it with an enveloped
 * XML signature and writes the signed text back into Reg02. Inherited fields (ArquivoXML,
 * NomeArquivo, the folder paths, _registrosEmpresa, Retorno, _Erro) carry state between steps.
 * COOIni and CooFinal are set while building DadosReducaoZ and read afterwards by the totalizer
 * and product builders, so the order in which elements are built matters. All data access goes
 * through one IBancoExtensao chosen in the constructor from the connection-type string, using
 * WHERE clauses built as text.
 */
using EnvioDeArquivosXML.Base;
using System;
using System.Collections;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using BancoDeDados;
using BancoDeDados.POCO;
using System.Collections.Generic;

namespace EnvioDeArquivosXML
{
    /// <summary>
    /// Envio da Redução Z - Versão 1.0
    /// </summary>
    public class EnvioRZ_RequisitoLVIII : EnvioArquivos
    {
        /// <summary>
        /// Picked once per instance in the constructor; every query and update in this class goes
        /// through it with a hand-built SQL WHERE fragment.
        /// </summary>
        private readonly BancoDeDados.Interfaces.IBancoExtensao _dataBaseODBC;
        private string SerieImpressora { get; set; }
        /// <summary>
        /// Only the first constructor assigns this; with the other two it keeps the default 0, and
        /// that 0 is what the file name and every "AND CRZ =" filter then use.
        /// </summary>
        private int CRZ { get; set; }
        /// <summary>
        /// Copied from the Reg02 row in XmlElementEcfeDadosReducaoZ; the Reg05 queries for
        /// totalizers and products only see the intended range after that method has run.
        /// </summary>
        private long COOIni { get; set; }
        private long CooFinal { get; set; }
        /// <summary>
        /// Filled by RZ_GerarArquivo with the generated-files folder, so callers can find the
        /// unsigned XML after a run.
        /// </summary>
        public string CaminhoGerado { get; private set; }

		/// <summary>
		/// Construtor principal do envio da Redução Z.
		/// </summary>
		/// <param name="serieImpressora">Numero de série da impressora.</param>
		/// <param name="contadorRZ">Contador de Redução Z.</param>
		/// <param name="numeroCredenciamento">Número do Credenciamento.</param>
		/// <param name="tipoConexao">Tipo de conexão com o banco de Dados.</param>
		public EnvioRZ_RequisitoLVIII(string serieImpressora, int contadorRZ, string numeroCredenciamento, string tipoConexao, string caminhoArquivo)
            : base(caminhoArquivo)
        {

            this.SerieImpressora = serieImpressora;
            this.CRZ = contadorRZ;
            this._numeroCredenciamentoJrpdv = numeroCredenciamento;

            // _caminhoPasta comes from the base constructor; the receipts subfolder is created
            // here so later saves into _caminhoPastaFinal do not fail on a missing directory.
            if (!Directory.Exists(_caminhoPasta)) { Directory.CreateDirectory(_caminhoPasta); }
            if (!Directory.Exists(_caminhoPasta + "\\Recibos dos Arquivos com Informações da Redução Z do PAF-ECF")) { Directory.CreateDirectory(_caminhoPasta + "\\Recibos dos Arquivos com Informações da Redução Z do PAF-ECF"); }

            this._caminhoPastaFinal = _caminhoPasta + "\\Recibos dos Arquivos com Informações da Redução Z do PAF-ECF";
            // CRZ is written without padding, so serial "ABC123" with counter 57 gives
            // "ReducaoZ_ABC123_57.XML"; the same name is reused for the generated and the signed
            // copy.
            this.NomeArquivo = "ReducaoZ_" + this.SerieImpressora + "_" + this.CRZ.ToString() + ".XML";
            // Only an exact match on the one literal string selects the first database class; any
            // other value, including null or empty, falls to ECF_Banco.
            if (tipoConexao == "RALTERO")
                _dataBaseODBC = new RALTERO_Banco();
            else
                _dataBaseODBC = new ECF_Banco();
            // Takes the first company row from an unfiltered query; here a missing company leaves
            // _registrosEmpresa null instead of throwing as the other constructors do.
            _registrosEmpresa = _dataBaseODBC.Empresa_SelecaoRegistro("").FirstOrDefault();
        }
        /// <summary>
        /// Sets the serial and folders but not CRZ, so it fits calls that work per serial, such as
        /// RZ_ConultaPendencias.
        /// </summary>
        public EnvioRZ_RequisitoLVIII(string  serieImpressora, string tipoConexao, string caminhoArquivo) : base(caminhoArquivo)
        {

            SerieImpressora = serieImpressora;
            if (!Directory.Exists(_caminhoPasta))
            {
                Directory.CreateDirectory(_caminhoPasta);
            }
            if (!Directory.Exists(_caminhoPasta + "//Recibos dos Arquivos com Informações da Redução Z do PAF-ECF"))
            {
                Directory.CreateDirectory(_caminhoPasta + "//Recibos dos Arquivos com Informações da Redução Z do PAF-ECF");
            }
            
            _caminhoPastaFinal = _caminhoPasta + "//Recibos dos Arquivos com Informações da Redução Z do PAF-ECF";
            // With CRZ still 0 here, the name always ends in "_0.XML".
            NomeArquivo = "ReducaoZ_" + SerieImpressora + "_" +CRZ.ToString() + ".XML";
            if (tipoConexao == "RALTERO")
                _dataBaseODBC = new RALTERO_Banco();
            else
                _dataBaseODBC = new ECF_Banco();
            this._registrosEmpresa = _dataBaseODBC.Empresa_SelecaoRegistro("").FirstOrDefault();
            // Stops construction when no company row exists, because the pending-query XML needs
            // the company's state registration.
            if (_registrosEmpresa == null)
                throw new Exception("Empresa não configurada no sistema VALLAREN.");
        }
        /// <summary>
        /// Sets neither serial, CRZ, folders nor file name; it suits
        /// Pendencias_ConsultaQuantidadePendente, which sets NomeArquivo itself and takes the
        /// serial as an argument.
        /// </summary>
        public EnvioRZ_RequisitoLVIII(string tipoConexao, string caminhoArquivo) : base(caminhoArquivo)
        {

            if (tipoConexao == "RALTERO")
                _dataBaseODBC = new RALTERO_Banco();
            else
                _dataBaseODBC = new ECF_Banco();
            this._registrosEmpresa = _dataBaseODBC.Empresa_SelecaoRegistro("").FirstOrDefault();
            if (_registrosEmpresa == null)
                throw new Exception("Empresa não configurada no sistema VALLAREN.");
        }
        /// <summary>
        ///  Citar "REQUISITO LVIII – RESPONSABILIDADES DOS BENEFICIÁRIOS DE CREDENCIAMENTO E DOS USUÁRIOS DE PAF-ECF. "
        /// </summary>
        /// <returns>TRUE E FALSE</returns>
        public Boolean RequisitoLVIII() {
            
            // Each step either returns true or throws: both validations throw on mismatch,
            // generation returns true, and signing rethrows. Failures therefore reach the caller
            // as exceptions rather than as a false result.
            if (RZ_ValidaTotalizadorGeral())
            {
                if (RZ_ValidaTotaisMovimentados())
                {
                    if (RZ_GerarArquivo())
                    {
                        if (RZ_AssinarArquivo())
                        {
                            // Nothing is sent to a web service here; the signed XML goes into
                            // Saida with status code 1 and a fixed protocol text, and the Reg02
                            // row is found by serial and CRZ.
                            Reg02 registro_banco = new Reg02();
                            registro_banco.CRZ = CRZ;
                            registro_banco.SerieImpressora = SerieImpressora;
                            registro_banco.DataEnvio = DateTime.Now;
                            registro_banco.Protocolo = "SALVO EM BANCO PARA GERAR IN LOCO";
                            registro_banco.Saida = ArquivoXML.OuterXml;
                            registro_banco.SituacaoProcessamentoCodigo = 1;
                            registro_banco.Mensagem = "SUCESSO";
                            _dataBaseODBC.Reg02_Atualiza_EnvioXML(registro_banco);
                            return true;
                        }
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// gera o arquivo a ser enviada para a consultar as pendências do contribuinte 
        /// </summary>
        /// <returns></returns>
        private XmlDocument GeraArquivo_ConsultaPendencia()
        {

            // The pending-items request holds only the company's state registration (IE_RG) under
            // ConsultarPendenciasContribuinte/Mensagem.
            XDocument xDoc = new XDocument(new XDeclaration("1.0", "utf-8", ""));
            xDoc.Add(new XElement("ConsultarPendenciasContribuinte",
                new XAttribute("Versao", "1.0")));
            xDoc.Element("ConsultarPendenciasContribuinte").Add(new XElement("Mensagem"));
            xDoc.Element("ConsultarPendenciasContribuinte").Element("Mensagem").Add(new XElement("IE"
                , _registrosEmpresa.IE_RG));

            if (!Directory.Exists(_caminhoPastaGerado)) { Directory.CreateDirectory(_caminhoPastaGerado); }
            // Saved under the current NomeArquivo, so the caller must set the file name before
            // calling this.
            xDoc.Save(_caminhoPastaGerado + NomeArquivo);

            XmlDocument xmlmesagem = new XmlDocument();
            xmlmesagem.PreserveWhitespace = false;
            // Reloaded into an XmlDocument because the base AssinarArquivo works on XmlDocument,
            // not XDocument.
            xmlmesagem.Load(xDoc.CreateReader());
            return xmlmesagem;
        }
        /// <summary>
        /// Faz envia dos arquivos de consulta ao serpo
        /// </summary>
        /// <returns></returns>
        public int Pendencias_ConsultaQuantidadePendente(string serieImpressora) {
            PendenciasContribuinte pendencia = new PendenciasContribuinte();
            // The name comes from the current time so each query writes its own file in the
            // generated folder.
            NomeArquivo = "pendencias" + DateTime.Now.ToString("hhMMss") + ".xml";
            // Signs the request through the base AssinarArquivo with an empty third argument, then
            // sends it with the name of the schema used for validation.
            XmlDocument mensagem_consulta = AssinarArquivo("ConsultarPendenciasContribuinte", GeraArquivo_ConsultaPendencia(), "");
            XmlDocument consulta_pendencias = ConsultarPendenciasContribuinte(mensagem_consulta.OuterXml, "blocoxconsultarpendenciascontribuinte.xsd");
            // A null reply and a reply without a ReducoesZ element both count as zero pending.
            if (consulta_pendencias != null)
            {
                if (consulta_pendencias.GetElementsByTagName("ReducoesZ").Count > 0)
                {
                    // Only the first ReducoesZ element is read; its Ecf child nodes are turned
                    // into ECF objects.
                    List<ECF> ListaEcfPendente = ECF.PendenciaECF(consulta_pendencias.GetElementsByTagName("ReducoesZ").Item(0).SelectNodes("Ecf"));
                    // An empty serial counts every pending ECF; otherwise only matching serials
                    // are counted, e.g. 3 pending entries of which 2 have serial X give 2.
                    if (serieImpressora != "")
                    {
                        return ListaEcfPendente.Where(x => x.NumeroFabricacaoEcf == serieImpressora).Count();
                    }
                    else 
                        return ListaEcfPendente.Count();
                }
            }
            return 0;
        }
        private Boolean RZ_GerarArquivo()
        {
            if (!Directory.Exists(_caminhoPastaGerado)) { Directory.CreateDirectory(_caminhoPastaGerado); }
            CaminhoGerado = _caminhoPastaGerado;
            // Root ReducaoZ (Versao 1.0) wraps a single Mensagem holding the establishment,
            // PAF-ECF and ECF parts in that order.
            XDocument xDoc = new XDocument(new XDeclaration("1.0", "utf-8", ""));
            xDoc.Add(new XElement("ReducaoZ",
                new XAttribute("Versao", "1.0")));
            xDoc.Element("ReducaoZ").Add(new XElement("Mensagem"));
            xDoc.Element("ReducaoZ").Element("Mensagem").Add(XmlElementEstabelecimento());
            xDoc.Element("ReducaoZ").Element("Mensagem").Add(XmlElementPafEcf());
            // Building the Ecf part also sets COOIni and CooFinal before the totalizers and
            // products are queried.
            xDoc.Element("ReducaoZ").Element("Mensagem").Add(XmlElementEcf());
            xDoc.Save(_caminhoPastaGerado + NomeArquivo);
            // ArquivoXML is the document that RZ_AssinarArquivo signs and RequisitoLVIII stores,
            // so this load links generation to signing.
            ArquivoXML.Load(xDoc.CreateReader());
            return true;
        }

        private Boolean RZ_AssinarArquivo() {
            try
            {
                if (!Directory.Exists(_caminhoPastaAssinado)) { Directory.CreateDirectory(_caminhoPastaAssinado); }
                // Certificate selection is delegated to the base class; its private key signs and
                // its X509 data goes into KeyInfo.
                _CertificadoDigital = SelecionarCertificadoDigital(false);

                //Buscando o nó a ser assinado.
                int qtd_assinatura = ArquivoXML.GetElementsByTagName("ReducaoZ").Count;

                // Exactly one ReducaoZ element is required, since the signature is appended to the
                // first one found.
                if (qtd_assinatura==0)
                    throw new Exception("A tag de assinatura ReducaoZ, não foi encontrada.");

                if (qtd_assinatura > 1)
                    throw new Exception("A tag de assinatura ReducaoZ, não foi encontrada.");

                Reference reference = new Reference();

                // An empty URI references the whole document; the enveloped transform leaves the
                // Signature element out of the digest, and C14N canonicalizes before hashing.
                reference.Uri = "";

                XmlDsigEnvelopedSignatureTransform env = new XmlDsigEnvelopedSignatureTransform();

                reference.AddTransform(env);

                XmlDsigC14NTransform c14 = new XmlDsigC14NTransform();

                reference.AddTransform(c14);

                KeyInfo keyInfo = new KeyInfo();

                keyInfo.AddClause(new KeyInfoX509Data(_CertificadoDigital));

                SignedXml signedXml = new SignedXml(ArquivoXML);

                signedXml.SigningKey = _CertificadoDigital.PrivateKey;

                signedXml.AddReference(reference);

                signedXml.KeyInfo = keyInfo;

                signedXml.ComputeSignature();

                XmlElement xmlDigitalSignature = signedXml.GetXml();

                // The Signature is imported into ArquivoXML and added as the last child of the
                // ReducaoZ root.
                ArquivoXML.GetElementsByTagName("ReducaoZ").Item(0).AppendChild(ArquivoXML.ImportNode(xmlDigitalSignature, true));

                XmlDocument xmlMensagemElemento = new XmlDocument();

                xmlMensagemElemento.PreserveWhitespace = false;

                xmlMensagemElemento = ArquivoXML;

                // The signed copy goes to the signed folder under the same file name as the
                // unsigned one.
                xmlMensagemElemento.Save(_caminhoPastaAssinado + NomeArquivo);

                ArquivoXML = xmlMensagemElemento;

                return true;
            }
            catch (Exception ex)
            {
                // Callers receive a new exception carrying only the original message text.
                throw new Exception(ex.Message);
            }
        }
        public Boolean RZ_Conulta()
        {
            // Finds the Reg02 row for this serial and CRZ to get the protocol returned by an
            // earlier send.
            Reg02 registro_banco = _dataBaseODBC.Reg02_SelecaoRegistro(" WHERE SerieImpressora = '" +
                SerieImpressora + "' AND CRZ = " + CRZ.ToString()).FirstOrDefault();
            try
            {
                // A missing row is thrown inside the try, so it ends in _Erro and a false return.
                if (registro_banco == null)
                {
                    throw new Exception("REGISTRO NÃO ENCONTRADO NA REG02 PARA CONSULTA.");
                }
                // On success the base ConsultarArquivo fills Retorno, whose status and message are
                // copied into the update record.
                if (ConsultarArquivo(registro_banco.Protocolo))
                {
                    Reg02 registro = new Reg02();
                    registro.CRZ = CRZ;
                    registro.SerieImpressora = SerieImpressora;
                    registro.SituacaoProcessamentoCodigo = Retorno.SituacaoProcessamentoCodigo;
                    registro.Mensagem = Retorno.Mensagem;
                    // The protocol is copied only when the reply has a non-empty one; otherwise
                    // the update record's Protocolo stays null.
                    if (Retorno.Protocolo != null && Retorno.Protocolo != "")
                    {
                        registro.Protocolo = Retorno.Protocolo;
                    }
                    _dataBaseODBC.Reg02_Atualiza_Consulta(registro);
                    return true;
                }
                return false;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return false;
            }
        }
        public int RZ_ConultaPendencias()
        {
            // Counts every Reg02 row for the serial, whatever its processing status.
            return _dataBaseODBC.Reg02_SelecaoRegistro(" WHERE SerieImpressora = '" + SerieImpressora + "'").Count;
        }
        /// <summary>
        /// Valida se o totalizo geral é igual a quantidade de totalizadores fiscais 
        /// </summary>
        /// <returns></returns>
        Boolean RZ_ValidaTotalizadorGeral()
        {
            // First() throws when no Reg02 row exists for this serial and CRZ; its movement date
            // drives the Reg05 queries below.
            Reg02 registro_banco = _dataBaseODBC.Reg02_SelecaoRegistro(" WHERE SerieImpressora = '" +
                SerieImpressora + "' AND CRZ = " + CRZ.ToString()).First();

            // Returns one entry per tax code used by Reg05 items on that date, each compared with
            // the Reg03 totals of this CRZ.
            IList<Reg03> registros = _dataBaseODBC.Reg05_SelecaoRegistroTX_ICMS(" WHERE SerieImpressora = '" + SerieImpressora + "' AND DATAMOV = '"
                + registro_banco.DataMovimentacao.ToString("yyyy-MM-dd") + "'");

            foreach (Reg03 txicms in registros)
            {
                //Pego o total da Reg03 para comparar com o parcial encontrada na reg05 
                IList<Reg03> registros_banco = _dataBaseODBC.Reg03_SelecaoRegistro(" WHERE SerieImpressora = '" +
                SerieImpressora + "' AND CRZ = " + CRZ.ToString() + " AND TotalizadorParcial = '" + txicms.TotalizadorParcial + "'");
                // When the exact name is missing, a LIKE search looks for a Reg03 name that
                // contains the Reg05 code, e.g. Reg05 "1700" matches Reg03 "01T1700".
                if (registros_banco.Count() == 0)
                {
                    //sendo como a porcentagem as vezes é 1,99.T1 faremos somente a verificção do valor inteiro
                    registros_banco = _dataBaseODBC.Reg03_SelecaoRegistro(" WHERE SerieImpressora = '" +
                SerieImpressora + "' AND CRZ = " + CRZ.ToString() + " AND TotalizadorParcial LIKE '%" + txicms.TotalizadorParcial + "%'");

                    // On a partial match, that date's Reg05 rows are renamed to the Reg03 name, so
                    // later exact-name queries find them.
                    if (registros_banco.Count() > 0)
                    {
                        _dataBaseODBC.Reg05_Atualiza_ICMS("SET Tx_ICMS = '" + registros_banco.First().TotalizadorParcial.ToString() +
                        "'", " WHERE SerieImpressora = '" + registros_banco.First().SerieImpressora.ToString() + "' AND tx_icms = '" + txicms.TotalizadorParcial.ToString() + "' " +
                        "AND DataMov = '" + registro_banco.DataMovimentacao.ToString("yyyy-MM-dd") + "'");
                    }
                }

                //caso não econtre iremos gerar o Reg03
                if (registros_banco.Count() == 0)
                {
                    // With no match at all, a new Reg03 total is inserted whose value is the sum
                    // of non-cancelled Reg05 items with that code on that date.
                    Reg03 registro = new Reg03 { SerieImpressora = SerieImpressora
                        , DataMovimentacao = registro_banco.DataMovimentacao
                        , CRZ = CRZ
                        , TotalizadorParcial = txicms.TotalizadorParcial
                        , ValorAcumulado = _dataBaseODBC.Reg05_SelecaoRegistroCanceladoSUM(" WHERE SerieImpressora = '" + SerieImpressora + "' AND DATAMOV = '"
                + registro_banco.DataMovimentacao.ToString("yyyy-MM-dd") + "' AND tx_icms = '" + txicms.TotalizadorParcial + "' AND CANCELADO = 'N' ")};
                    _dataBaseODBC.Reg03_Inserir(registro);
                }
            }
            // Reaching this point means every Reg05 code now has a Reg03 total; the method returns
            // true or throws.
            return true;
        }
        private Boolean RZ_ValidaTotaisMovimentados()
        {
            //Recupera o registro da Reg02 para comparar com o registro da Reg03
            Reg02 registro_reg02 = _dataBaseODBC.Reg02_SelecaoRegistro(" WHERE SerieImpressora = '" +
                SerieImpressora + "' AND CRZ = " + CRZ.ToString()).First();            

            //recupera o TOTAL VENDA BRUTA, e valida se é igual da Reg02 Para liberar o envio da RZ
            decimal decTotalVBR_Reg03 = _dataBaseODBC.Reg03_TotalVendaBrutaSUM(" WHERE SerieImpressora = '" +
                SerieImpressora + "' AND CRZ = " + CRZ.ToString());

            // With COOIni above zero, only items inside the closing's COO range count; otherwise
            // every Reg05 row of the serial counts, regardless of date.
            decimal decTotalVBR_Reg05 = _dataBaseODBC.Reg05_SelecaoTotalVendaBrutaSUM(" WHERE CANCELADO = 'N' AND SerieImpressora = '" +
                SerieImpressora + "' " + (registro_reg02.COOIni > 0 ? " AND COO BETWEEN " + registro_reg02.COOIni.ToString() + " AND " + registro_reg02.COOFin.ToString() + " " : ""));

            // Cancelled items are added too, so this total covers all Reg05 rows in the range.
            decTotalVBR_Reg05 = decTotalVBR_Reg05 + _dataBaseODBC.Reg05_SelecaoTotalVendaBrutaSUM(" WHERE CANCELADO <> 'N' AND SerieImpressora = '" +
                SerieImpressora + "' " + (registro_reg02.COOIni > 0 ? " AND COO BETWEEN " + registro_reg02.COOIni.ToString() + " AND " + registro_reg02.COOFin.ToString() + " " : ""));




            // A positive daily gross sale with no Reg05 value means the item rows are missing, so
            // sending stops.
            if (registro_reg02.VendaBrutaDiaria > 0)
                if (decTotalVBR_Reg05 == 0)
                    throw new Exception("Não foram encontrados registros na Reg05! \nContate o suporte.");

            // Allows up to 0.50 of difference: Reg02 100.00 against Reg03 100.40 passes, against
            // 100.60 throws.
            if (registro_reg02.VendaBrutaDiaria != decTotalVBR_Reg03)
                if (Math.Abs(registro_reg02.VendaBrutaDiaria - decTotalVBR_Reg03) > 0.5m)
                    throw new Exception("O valor da venda bruta diaria na Reg02 (" + registro_reg02.VendaBrutaDiaria.ToString() + "), não bate com o valor total da Reg03(" + decTotalVBR_Reg03.ToString() + ")! \nContate o suporte.");

            // The same 0.50 limit applies between the item rows and the Reg03 totals.
            if (Math.Abs(decTotalVBR_Reg05- decTotalVBR_Reg03) > 0.5m)
                throw new Exception("O valor da venda bruta diaria na Reg03 (" + decTotalVBR_Reg03.ToString() + "), não bate com o valor total da Reg05 (" + decTotalVBR_Reg05.ToString() + ")! \nContate o suporte.");

            return true;
        }
        private XElement XmlElementEcf()
        {
            XElement Ecf = new XElement("Ecf");
            Ecf.Add(new XElement("NumeroFabricacao", SerieImpressora));
            Ecf.Add(XmlElementEcfeDadosReducaoZ());
            return Ecf;
        }
        private XElement XmlElementEcfeDadosReducaoZ()
        {
            // Serials starting with one of the four listed prefixes get a nine-digit COO, others
            // six, e.g. COO 123 becomes "000000123" or "000123"; a serial shorter than four
            // characters makes Substring throw.
            string Formatcoo = "EP11,EP12,BE11,DR10".IndexOf(SerieImpressora.Substring(0, 4)) < 0 ? "000000" : "000000000";
            //Recupera o registro da Reg02 para comparar com o registro da Reg03
            Reg02 registro_banco = _dataBaseODBC.Reg02_SelecaoRegistro(" WHERE SerieImpressora = '" +
                SerieImpressora + "' AND CRZ = " + CRZ.ToString()).First();
            // Stored on the instance because the totalizer and product queries below filter Reg05
            // by this COO range.
            COOIni = registro_banco.COOIni;
            CooFinal = registro_banco.COOFin;
            XElement DadosReducaoZ = new XElement("DadosReducaoZ");
            DadosReducaoZ.Add(new XElement("DataReferencia", registro_banco.DataMovimentacao.ToString("yyyy-MM-dd")));
            // Date and time are joined with a "T" to form an ISO 8601 style timestamp.
            DadosReducaoZ.Add(new XElement("DataHoraEmissao", registro_banco.DataEmissao.ToString("yyyy-MM-dd") + "T" + registro_banco.DataEmissao.ToString("HH:mm:ss")));
            // CRZ is padded to four digits and CRO to three, e.g. 7 becomes "0007" and "007".
            DadosReducaoZ.Add(new XElement("CRZ", registro_banco.CRZ.ToString("0000")));
            DadosReducaoZ.Add(new XElement("COO", registro_banco.COO.ToString(Formatcoo)));
            DadosReducaoZ.Add(new XElement("CRO", registro_banco.CRO.ToString("000")));
            DadosReducaoZ.Add(new XElement("VendaBrutaDiaria", ConvertValorBrutoDiario(registro_banco.VendaBrutaDiaria)));
            DadosReducaoZ.Add(new XElement("GT", ConvertValorGradeTotal(registro_banco.GTAtual)));
            DadosReducaoZ.Add(XmlElementTotalizadoresParciais());
            return DadosReducaoZ;
        }
        private XElement XmlElementTotalizadoresParciais()
        {
            XElement TotalizadoresParciais = new XElement("TotalizadoresParciais");
            //Recuperar todos os totalizadores.
            // Necessitam estar dentro do intervalo 
            IList<Reg03> listaReg03 = _dataBaseODBC.Reg03_SelecaoRegistro(" WHERE TotalizadorParcial NOT IN ('Can-T','Can-S','DT','DS','AT','AS','OPNF','FS1','IS1','NS1') AND ValorAcumulado > 0 AND "
                + " SerieImpressora = '" + SerieImpressora + "' AND CRZ = " + CRZ.ToString());
            // Lists the tax codes actually used by Reg05 items inside the COO range.
            IList<Reg03> listaReg05 = _dataBaseODBC.Reg05_SelecaoRegistroTX_ICMS(" WHERE SerieImpressora = '" + SerieImpressora + "' AND COO BETWEEN " + COOIni.ToString() + " AND " + CooFinal.ToString());
            foreach (var registro in listaReg05)
            {
                // A code used by items but missing from the filtered Reg03 list is added with
                // value 0 so its products still appear.
                if (!listaReg03.Any(x => x.TotalizadorParcial == registro.TotalizadorParcial))
                { 
                    // This is a substring search on the quoted list, so any code that occurs
                    // inside that text, e.g. "S1", is skipped as well.
                    if ("'Can-T','Can-S','DT','DS','AT','AS','OPNF','FS1','IS1','NS1'".IndexOf(registro.TotalizadorParcial) == -1)
                    {
                        listaReg03.Add(new Reg03() { SerieImpressora = SerieImpressora, CRZ = CRZ, TotalizadorParcial = registro.TotalizadorParcial, ValorAcumulado = 0 });
                    }
                }
            }
            if (listaReg03.Count == 0)
            {
                // When nothing is left, a single zero-valued placeholder totalizer is written so
                // the element is never empty.
                listaReg03.Add(new Reg03() { SerieImpressora = SerieImpressora, CRZ = CRZ, TotalizadorParcial = "01T1700", ValorAcumulado = 0 });
            }
            foreach (Reg03 total_parcial in listaReg03)
            {

                XElement TotalizadorParcial = new XElement("TotalizadorParcial");
                TotalizadorParcial.Add(new XElement("Nome", total_parcial.TotalizadorParcial));
                TotalizadorParcial.Add(new XElement("Valor", ConvertValorTotalizadorParcial(total_parcial.ValorAcumulado)));
                // The date argument is not used by the product query, which selects rows by COO
                // range, so the added entries with an unset date behave the same.
                TotalizadorParcial.Add(XmlElementProdutosServicos(total_parcial.SerieImpressora, total_parcial.DataMovimentacao,
                    total_parcial.TotalizadorParcial));
                TotalizadoresParciais.Add(TotalizadorParcial);
            }
            return TotalizadoresParciais;
        }
        private XElement XmlElementProdutosServicos(string serieImpressora, DateTime dataMovimento, string totalizadorParcial)
        {
            // Item rows are summed per product code for one tax code within the COO range.
            IList<Reg05> registros = _dataBaseODBC.Reg05_SelecaoRegistroSUM(" WHERE SerieImpressora = '" + serieImpressora +  "' AND tx_icms = '" + totalizadorParcial + "' AND COO BETWEEN " +
                COOIni.ToString() + " AND " + CooFinal.ToString(), " Group by CodigoProd ");
            XElement ProdutosServicos = new XElement("ProdutosServicos");
            // The null check applies only when the COO range spans more than one value.
            if (COOIni != CooFinal)
                if (registros == null)
                {
                    throw new Exception("Código: 999  \nMensagem: Não foram encontrados registro de venda para o envio do bloco X.");
                }
            foreach (Reg05 registro in registros)
            {
                if (registro.Desconto > 0 || registro.DescontoNoItem > 0)
                    Console.WriteLine("");

                XElement Produto = new XElement("Produto");
                Produto.Add(new XElement("Descricao", registro.Descricao));
                // An invalid EAN-13 gives a null value, which produces an empty CodigoGTIN element
                // rather than leaving it out.
                Produto.Add(new XElement("CodigoGTIN", ValidarEAN13(registro.CodigoProduto) ? registro.CodigoProduto : null));
                Produto.Add((!string.IsNullOrWhiteSpace(registro.Cest)) ?
                    new XElement("CodigoCEST", registro.Cest.Trim())
                    : new XElement("CodigoCEST"));
                // An empty classification on the item falls back to a lookup of the product's NCM
                // by its code.
                Produto.Add(new XElement("CodigoNCMSH", registro.Classfiscal != "" ? registro.Classfiscal : _dataBaseODBC.Produtos_NCM_Consulta(registro.CodigoProduto)));
                Produto.Add(new XElement("CodigoProprio", registro.CodigoProduto));
                Produto.Add(new XElement("Quantidade", ConvertDecimalQuantidade(registro.Quantidade)));

                Produto.Add(new XElement("Unidade", registro.Unidade));
                // Item and subtotal discounts are added before taking the absolute value, so the
                // output is never negative.
                Produto.Add(new XElement("ValorDesconto", ConvertDecimal(Math.Abs(registro.Desconto + registro.DescontoNoItem))));
                Produto.Add(new XElement("ValorAcrescimo", ConvertDecimal(Math.Abs(registro.Acrescimo))));
                Produto.Add(new XElement("ValorCancelamento", ConvertDecimal(registro.ValorCancelado)));
                Produto.Add(new XElement("ValorTotalLiquido", ConvertDecimal(Math.Abs(registro.ValortotalLiquido))));

                ProdutosServicos.Add(Produto);
                var teste = ProdutosServicos.ToString();
            }

            return ProdutosServicos;
        }
        /// <summary>
        /// Método que solicita o cancelamento da Redução Z enviada.
        /// </summary>
        /// <returns>TRUE e FALSE</returns>
        public Boolean Cancelar() {
            //Recupera o registro da Reg02 para comparar com o registro da Reg03
            Reg02 registro_banco = _dataBaseODBC.Reg02_SelecaoRegistro(" WHERE SerieImpressora = '" +
                SerieImpressora + "' AND CRZ = " + CRZ.ToString()).First();
            // The Reg02 lookup above sits outside the try, so a missing row throws to the caller
            // instead of setting _Erro.
            try
            {
                // The maintenance message carries the protocol from the earlier send as Recibo,
                // plus a fixed reason text.
                XDocument xDoc = new XDocument(new XDeclaration("1.0", "utf-8", ""));
                xDoc.Add(new XElement("Manutencao",
                    new XAttribute("Versao", "1.0")));
                xDoc.Element("Manutencao").Add(new XElement("Mensagem"));
                xDoc.Element("Manutencao").Element("Mensagem").Add(new XElement("Recibo",
                   registro_banco.Protocolo));
                xDoc.Element("Manutencao").Element("Mensagem").Add(new XElement("Motivo",
                   "Reducao Z enviada com informacoes irregulares aos dados reais."));
                // Replaces whatever ArquivoXML held before, so the signed closing XML is no longer
                // in memory after this.
                ArquivoXML.Load(xDoc.CreateReader());

                // The base class signs the Mensagem element inside Manutencao, and the result is
                // loaded back into ArquivoXML before sending.
                XmlDocument mensagemelemento = AssinarArquivo("Mensagem", ArquivoXML,"Manutencao");
                ArquivoXML.LoadXml(mensagemelemento.InnerXml);
                // After a successful cancel, the Reg02 send fields are reset to 1901-01-01, an
                // empty protocol, a single-space Saida and status 0.
                if (CancelarArquivo())
				{
                    Reg02 registro = new Reg02();
                    registro.CRZ = CRZ;
                    registro.SerieImpressora = SerieImpressora;
                    registro.DataEnvio =Convert.ToDateTime("1901-01-01");
                    registro.Protocolo = "";
                    registro.Saida = " ";
                    registro.SituacaoProcessamentoCodigo = 0;
                    registro.Mensagem = "";
                    _dataBaseODBC.Reg02_Atualiza_EnvioXML(registro);
                    return true;
                }
			}
            catch(Exception e)
			{ 
                // Errors inside the try end up only in _Erro, and the method returns false.
                _Erro = e.Message; 
            }
            return false;
        }
        /// <summary>
        /// Método que solicita o reprocessamento do arquivo que retornou erro.
        /// </summary>
        /// <returns>TRUE e FALSE</returns>
        public Boolean Reprocessar() {
            //Recupera o registro da Reg02 para comparar com o registro da Reg03
            Reg02 registro_banco = _dataBaseODBC.Reg02_SelecaoRegistro(" WHERE SerieImpressora = '" +
                SerieImpressora + "' AND CRZ = " + CRZ.ToString()).First();
            // Builds the same Manutencao message as Cancelar, differing only in the reason text.
            try
            {
                XDocument xDoc = new XDocument(new XDeclaration("1.0", "utf-8", ""));
                xDoc.Add(new XElement("Manutencao",
                    new XAttribute("Versao", "1.0")));
                xDoc.Element("Manutencao").Add(new XElement("Mensagem"));
                xDoc.Element("Manutencao").Element("Mensagem").Add(new XElement("Recibo",
                   registro_banco.Protocolo));
                xDoc.Element("Manutencao").Element("Mensagem").Add(new XElement("Motivo",
                   "Reprocessando arquivo que retornou erro"));
                ArquivoXML.Load(xDoc.CreateReader());

           
                XmlDocument mensagemelemento = AssinarArquivo("Mensagem", ArquivoXML, "Manutencao");
                ArquivoXML.LoadXml(mensagemelemento.InnerXml);
                // On success, Reg02 takes the date, protocol, status and message from Retorno, and
                // Saida then holds the signed maintenance message, not the closing XML.
                if (ReprocessarArquivo())
                {
                    Reg02 registro = new Reg02();
                    registro.CRZ = CRZ;
                    registro.SerieImpressora = SerieImpressora;
                    registro.DataEnvio = Retorno.DataEnvioXml;
                    registro.Protocolo = Retorno.Protocolo;
                    registro.Saida = ArquivoXML.OuterXml;
                    registro.SituacaoProcessamentoCodigo = Retorno.SituacaoProcessamentoCodigo;
                    registro.Mensagem = Retorno.Mensagem;
                    _dataBaseODBC.Reg02_Atualiza_EnvioXML(registro);
                    return true;
                }
            }
            catch (Exception e)
            { 
                _Erro = e.Message;               
            }
            return false;

        }
    }

}
