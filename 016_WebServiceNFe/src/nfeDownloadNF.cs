/*
 * Talks to the NF-e DFe distribution web service for one Empresa. It builds distDFeInt request
 * documents and sends them through NFeDistribuicaoDFeSoapClient, authenticated with the
 * certificate found by serial number in the current user's store. It then checks the returned
 * cStat and unpacks the base64, gzip-compressed docZip payloads into XML. ConsultaDocumentos walks
 * the NSU sequence and stores summaries and events through ManifestoNFeRepositorio. BaixarChave
 * and DownloadXMLPendentes fetch full documents per access key, sending a CienciaDaOperacao event
 * first when a note has no recorded event. Saved files go to a DownloadXML folder beside the
 * assembly, which the constructor creates.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using WebServiceNFe.Dominio;
using WebServiceNFe.Dominio.Enum;
using WebServiceNFe.NFeDistribuicaoDFe;
using WebServiceNFe.Repositorio;
using WebServiceNFe.Servicos;

namespace WebServiceNFe {
    public class nfeDownloadNF {

        /// <summary>
        /// Used as the client certificate for every SOAP call, located through its SerialNumber,
        /// and passed to each event class built here.
        /// </summary>
        private X509Certificate2 _certificadoDigital;

        /// <summary>
        /// Directory of the running assembly; every file saved by this class goes under its
        /// DownloadXML subfolder.
        /// </summary>
        public readonly string _CaminhoArquivo = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        public EAmiente Ambiente { get; private set; }
        public int CodigoUF { get; private set; }

        public string _Erro { get; private set; }
        public string _SalvoEm { get; private set; }

        public readonly Empresa _empresa;
        private readonly Banco _bancoDeDados;

        private readonly ManifestoNFeRepositorio _repositorio;


        public nfeDownloadNF(EAmiente ambiente, int cUF, Banco banco, Empresa empresa, X509Certificate2 certificadoDigital) {
            Ambiente = ambiente;
            CodigoUF = cUF;
            _bancoDeDados = banco;
            _certificadoDigital = certificadoDigital;
            _empresa = empresa;
            _repositorio = new ManifestoNFeRepositorio(banco, empresa);

            // Creating the folder here keeps the later Save calls into DownloadXML from failing on
            // a missing directory.
            if (!Directory.Exists(_CaminhoArquivo + "\\DownloadXML\\")) Directory.CreateDirectory(_CaminhoArquivo + "\\DownloadXML\\");

        }

        #region Métodos de Criação do XML

        /// <summary>
        /// Builds a request for one document by its access key. tpAmb is written as the enum's
        /// numeric value, so an Ambiente whose value is 2 gives &lt;tpAmb&gt;2&lt;/tpAmb&gt;.
        /// </summary>
        private XmlDocument CriarXML_consChNFe(string chave) {

            StringBuilder xmlsoap = new StringBuilder();

            xmlsoap.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
            xmlsoap.Append("<distDFeInt xmlns=\"http://www.portalfiscal.inf.br/nfe\" versao=\"1.01\">");
            xmlsoap.Append("<tpAmb>" + ((int)Ambiente).ToString() + "</tpAmb>");
            xmlsoap.Append("<CNPJ>" + _empresa.Cnpj + "</CNPJ>");
            xmlsoap.Append("<consChNFe>");
            xmlsoap.Append("<chNFe>" + chave + "</chNFe>");
            xmlsoap.Append("</consChNFe>");
            xmlsoap.Append("</distDFeInt>");

            var xmlDocument = new XmlDocument();
            xmlDocument.LoadXml(xmlsoap.ToString());
            return xmlDocument;
        }

        private XmlDocument CriarXML_distDFeInt(NotaFiscalEletronica nota) {

            StringBuilder xmlsoap = new StringBuilder();

            xmlsoap.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
            xmlsoap.Append("<distDFeInt xmlns=\"http://www.portalfiscal.inf.br/nfe\" versao=\"1.01\">");
            xmlsoap.Append("<tpAmb>" + Ambiente.ToString() + "</tpAmb>");
            xmlsoap.Append("<CNPJ>" + _empresa.Cnpj + "</CNPJ>");
            xmlsoap.Append("<consNSU>");
            xmlsoap.Append("<NSU>" + nota.NSU.ToString("000000000000000") + "</NSU>");
            xmlsoap.Append("</consNSU>");
            xmlsoap.Append("<consChNFe>");
            xmlsoap.Append("<chNFe>" + nota.Chave + "</chNFe>");
            xmlsoap.Append("</consChNFe>");
            xmlsoap.Append("</distDFeInt>");

            var xmlDocument = new XmlDocument();
            xmlDocument.LoadXml(xmlsoap.ToString());
            return xmlDocument;
        }

        /// <summary>
        /// Builds a request for the single document stored under one NSU. The number is zero-padded
        /// to 15 digits, so 42 becomes 000000000000042.
        /// </summary>
        private XmlDocument CriarXML_consNSU(long nsu) {

            StringBuilder xmlsoap = new StringBuilder();

            xmlsoap.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
            xmlsoap.Append("<distDFeInt xmlns=\"http://www.portalfiscal.inf.br/nfe\" versao=\"1.01\">");
            xmlsoap.Append("<tpAmb>" + ((int)Ambiente).ToString() + "</tpAmb>");
            xmlsoap.Append("<CNPJ>" + _empresa.Cnpj + "</CNPJ>");
            xmlsoap.Append("<consNSU>");
            xmlsoap.Append("<NSU>" + nsu.ToString("000000000000000") + "</NSU>");
            xmlsoap.Append("</consNSU>");
            xmlsoap.Append("</distDFeInt>");

            var xmlDocument = new XmlDocument();
            xmlDocument.LoadXml(xmlsoap.ToString());
            return xmlDocument;
        }

        /// <summary>
        /// Builds a request for the batch of documents after ultNSU. The response's docZip elements
        /// and maxNSU value are what ConsultaDocumentos reads to decide whether to fetch another
        /// page.
        /// </summary>
        private XmlDocument CriarXML_distNSU(long ultNSU) {

            StringBuilder xmlsoap = new StringBuilder();

            xmlsoap.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
            xmlsoap.Append("<distDFeInt xmlns=\"http://www.portalfiscal.inf.br/nfe\" versao=\"1.01\">");
            xmlsoap.Append("<tpAmb>" + ((int)Ambiente).ToString() + "</tpAmb>");
            xmlsoap.Append("<CNPJ>" + _empresa.Cnpj + "</CNPJ>");
            xmlsoap.Append("<distNSU>");
            xmlsoap.Append("<ultNSU>" + ultNSU.ToString("000000000000000") + "</ultNSU>");
            xmlsoap.Append("</distNSU>");
            xmlsoap.Append("</distDFeInt>");

            var xmlDocument = new XmlDocument();
            xmlDocument.LoadXml(xmlsoap.ToString());
            return xmlDocument;
        }

        #endregion

        #region Métodos de Consulta Webservice Distribuição DFe

        /// <summary>
        /// Fetches the document for one NSU synchronously and returns only the first docZip,
        /// decompressed and parsed. It returns null when RetornoValida rejects the response or when
        /// no docZip is present.
        /// </summary>
        public XmlDocument BaixarNSU(long nsu) {

            var _dsITemp = CriarXML_consNSU(nsu);

            XElement _dsI = XElement.Parse(_dsITemp.InnerXml);

            NFeDistribuicaoDFe.NFeDistribuicaoDFeSoapClient nfeDistribuicao = new NFeDistribuicaoDFeSoapClient();
            nfeDistribuicao.ClientCredentials.ClientCertificate.SetCertificate(
                StoreLocation.CurrentUser,
                StoreName.My,
                X509FindType.FindBySerialNumber,
                _certificadoDigital.SerialNumber);

            XElement _xmlRetorno = nfeDistribuicao.nfeDistDFeInteresse(_dsI);

            //Valida Retorno
            if (RetornoValida(_xmlRetorno)) {
                var _retorno = ConverteStringParaXML(_xmlRetorno.ToString());

                if (_retorno.GetElementsByTagName("docZip").Count > 0 && _retorno.GetElementsByTagName("docZip")[0].InnerText != null) {
                    byte[] _xml = System.Convert.FromBase64String(_retorno.GetElementsByTagName("docZip")[0].InnerText);
                    return ConverteStringParaXML(descompactar(_xml));
                }
            }
            return null;
        }

        /// <summary>
        /// Accepts only cStat 138, 653 or 137. Any other code is reported with xMotivo and dhResp
        /// through JRLogController and yields false. An accepted response overwrites
        /// DownloadXML\retorno.xml, so that file holds only the latest one.
        /// </summary>
        private bool RetornoValida(XElement retornoXML) {

            var retorno = ConverteStringParaXML(retornoXML.ToString());

            // A response with no cStat element, or a non-numeric one, throws here instead of
            // returning false.
            if (Convert.ToInt16(retorno.GetElementsByTagName("cStat")[0].InnerText) != 138 && Convert.ToInt16(retorno.GetElementsByTagName("cStat")[0].InnerText) != 653 && Convert.ToInt16(retorno.GetElementsByTagName("cStat")[0].InnerText) != 137) {
                new JRLogController(_empresa).EnviarErro("cStat : " + retorno.GetElementsByTagName("cStat")[0].InnerText + "\nxMotivo : " + retorno.GetElementsByTagName("xMotivo")[0].InnerText + "\ndhResp : " + retorno.GetElementsByTagName("dhResp")[0].InnerText);
                return false;
            }
            else {
                retornoXML.Save(_CaminhoArquivo + "\\DownloadXML\\retorno.xml");
                return true;
            }
        }

        #endregion

        #region Semi-Automático

        /// <summary>
        /// Tries every note that the repository lists as having no XML, one at a time. The first
        /// exception ends the loop and is logged rather than rethrown, so the remaining notes wait
        /// for the next call.
        /// </summary>
        public void DownloadXMLPendentes() {
            try {

                List<NotaFiscalEletronica> _listaNotas = new ManifestoNFeRepositorio(_bancoDeDados, _empresa).ListaDeNotasSemXML();

                foreach (NotaFiscalEletronica nota in _listaNotas) {
                    BaixarChave(nota);
                }
            }
            catch (Exception ex) {
                new JRLogController(_empresa).EnviarErro((ex.InnerException ?? ex).ToString());
            }
        }


        /// <summary>
        /// Downloads the full XML for one note by its access key and stores it when the response
        /// carries a processed document. A cStat 653 answer marks the note OperacaoNaoRealizada
        /// instead.
        /// </summary>
        public void BaixarChave(NotaFiscalEletronica nota) {

            XmlDocument doc = new XmlDocument();

            // A note with no recorded event gets a CienciaDaOperacao event, with an empty
            // justification, before its document is requested.
            if (nota.UltimoEventoCodigo == default(ETipoEvento)) {
                EventoServicos _ciencia = new EventoServicos(
                            new Dominio.Eventos.CienciaDaOperacao(_empresa, _certificadoDigital, Ambiente, _bancoDeDados), _bancoDeDados);
                _ciencia.EventoOPeracao(nota.Chave, "");
            }

            doc = CriarXML_consChNFe(nota.Chave);

            XElement _dsI = XElement.Parse(doc.InnerXml);

            NFeDistribuicaoDFe.NFeDistribuicaoDFeSoapClient nfeDistribuicao = new NFeDistribuicaoDFeSoapClient();
            nfeDistribuicao.ClientCredentials.ClientCertificate.SetCertificate(
                StoreLocation.CurrentUser,
                StoreName.My,
                X509FindType.FindBySerialNumber,
                _certificadoDigital.SerialNumber);

            // Reading task.Result blocks until the response arrives. A faulted call throws on that
            // read and is handled by the catch below. The loop repeats only while the result's
            // string form equals the fixed text it is compared with.
            var task = nfeDistribuicao.nfeDistDFeInteresseAsync(_dsI);

            XElement _xmlRetorno = null;
            try {

                do {
                    if (task.Result.ToString() != "{Ainda não computado}") {
                        _xmlRetorno = task.Result.Body.nfeDistDFeInteresseResult;
                    }

                } while (task.Result.ToString() == "{Ainda não computado}");

            }
            catch {
                // Logs the task's inner exception and gives up on this note without touching the
                // repository.
                new JRLogController(_empresa).EnviarErro(task.Exception.InnerException.ToString());
                return;
            }

            if (_xmlRetorno != null) {
                //Valida Retorno
                if (RetornoValida(_xmlRetorno)) {

                    var _retornoXML = ConverteStringParaXML(_xmlRetorno.ToString());

                    // RetornoValida has already limited cStat to 137, 653 or 138, so only a 138
                    // response goes on to read a docZip.
                    string cStat = _retornoXML.GetElementsByTagName("cStat")[0].InnerText;

                    if (cStat == "137") return;

                    //operação não realizada, atualiza o evento e aborta o downlaod do xml pois o mesmo não existe.
                    if (cStat == "653") {
                        _repositorio.SalvarEventoUltimoEvento(nota.Chave, ETipoEvento.OperacaoNaoRealizada);
                        return;
                    }

                    if (_retornoXML.GetElementsByTagName("docZip")[0].InnerText != null) {
                        byte[] _xml = System.Convert.FromBase64String(_retornoXML.GetElementsByTagName("docZip")[0].InnerText);
                        var xml = ConverteStringParaXML(descompactar(_xml));
                        // nota.XML is set whatever the schema, but the file and SalvarEvento below
                        // run only for a procNFe schema.
                        nota.XML = xml.OuterXml;

                        var schema = _retornoXML.GetElementsByTagName("docZip")[0].Attributes.GetNamedItem("schema").Value;
                        // NSU is cleared before saving, so a download by key reaches SalvarEvento
                        // with NSU 0.
                        nota.NSU = 0;

                        // Only a processed document is written as <chave>.xml. Other schemas, such
                        // as a summary, leave both the file and the repository untouched in this
                        // method.
                        if (schema.Contains("procNFe")) {
                            nota.AdicionarSchema(schema);
                            xml.Save(_CaminhoArquivo + "\\DownloadXML\\" + nota.Chave + ".xml");
                            _repositorio.SalvarEvento(nota);
                        }

                    }
                }
            }

        }

        /// <summary>
        /// Sends a distNSU request for documents after nsu and returns the response document
        /// whatever RetornoValida decides; a rejection is only logged. Any exception is logged with
        /// the label BaixarListaNSU, and null is returned.
        /// </summary>
        public XmlDocument PegarNSUs(long nsu) {

            try {

                var _dsITemp = CriarXML_distNSU(nsu);
                XElement _dsI = XElement.Parse(_dsITemp.InnerXml);

                // ServicePointManager settings apply to the whole process, so they also govern
                // later HTTPS connections, including those made by BaixarNSU and BaixarChave.
                System.Net.ServicePointManager.Expect100Continue = true;
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls | System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;

                NFeDistribuicaoDFe.NFeDistribuicaoDFeSoapClient nfeDistribuicao = new NFeDistribuicaoDFeSoapClient();
                nfeDistribuicao.ClientCredentials.ClientCertificate.SetCertificate(
                    StoreLocation.CurrentUser,
                    StoreName.My,
                    X509FindType.FindBySerialNumber,
                    _certificadoDigital.SerialNumber);

                XElement _xmlRetorno = nfeDistribuicao.nfeDistDFeInteresse(_dsI);

                //Valida Retorno

                RetornoValida(_xmlRetorno);


                return ConverteStringParaXML(_xmlRetorno.ToString());
            }
            catch (Exception ex) {
                new JRLogController(_empresa).EnviarErro("Local : BaixarListaNSU\nMensagem : " + ex.Message);
            }
            return null;
        }

        /// <summary>
        /// Pages through the distribution feed; nsu 0 means resume from the repository's last
        /// stored NSU. Each docZip becomes a NotaFiscalEletronica stamped with its own NSU and
        /// schema. The method then calls itself from the last NSU seen, as long as that value is
        /// not above maxNSU.
        /// </summary>
        public void ConsultaDocumentos(long nsu) {

            if (nsu == 0) nsu = _repositorio.ObterUltimoNSU();

            XmlDocument xml = PegarNSUs(nsu);

            if (xml == null) return;

            // A response with cStat 656 ends paging without saving NSU.xml or touching the
            // repository.
            if (xml.GetElementsByTagName("cStat").Item(0).InnerText == "656") return;

            // Overwritten on every page, so only the most recent batch stays on disk.
            xml.Save(_CaminhoArquivo + "\\DownloadXML\\NSU.xml");

            long maxNSU = 0;
            // When maxNSU is absent it stays 0, so any positive last NSU stops the recursion after
            // this page.
            if (xml.OuterXml.ToString().Contains("maxNSU")) maxNSU = long.Parse(xml.GetElementsByTagName("maxNSU")[0].InnerText);
            long nsuZIP = 0;

            if (xml.GetElementsByTagName("docZip").Count > 0) {
                for (int i = 0; i <= xml.GetElementsByTagName("docZip").Count - 1; i++) {
                    // nsu is reused to hold the current docZip's NSU.
                    nsu = long.Parse(xml.GetElementsByTagName("docZip")[i].Attributes.GetNamedItem("NSU").Value);
                    var schema = xml.GetElementsByTagName("docZip")[i].Attributes.GetNamedItem("schema").InnerText;
                    byte[] _xml = System.Convert.FromBase64String(xml.GetElementsByTagName("docZip")[i].InnerText);
                    var _xmlRetorno = ConverteStringParaXML(descompactar(_xml));

                    var nota = new NotaFiscalEletronica();
                    nota.AdicionarSchema(schema);
                    nota.NSU = nsu;
                    nota.CarregarDadosDoXML(_xmlRetorno);

                    ManifestoNFeRepositorio manifestoNfe = new ManifestoNFeRepositorio(_bancoDeDados, _empresa);

                    // resNFe_v and procNFe_v documents go to Salvar. For procEventoNFe documents,
                    // tpEvento 210200, 210210, 210220 and 210240 set the matching ETipoEvento on
                    // the note named by chNFe, and other values change nothing. Every docZip,
                    // whatever its schema, then reaches SalvarEvento.
                    if (schema.Contains("resNFe_v") || schema.Contains("procNFe_v")) {
                        nota.CarregarDadosDoXML(_xmlRetorno);
                        manifestoNfe.Salvar(nota);

                    }
                    else if (schema.Contains("procEventoNFe")) {
                        //pega o tipo do evento e atualiza o tipo do evento da nota
                        if (_xmlRetorno.GetElementsByTagName("tpEvento")[0].InnerText == "210200") manifestoNfe.SalvarEventoUltimoEvento(_xmlRetorno.GetElementsByTagName("chNFe")[0].InnerText, ETipoEvento.ConfirmacaoDeOperacaoPeloDestinatario);
                        if (_xmlRetorno.GetElementsByTagName("tpEvento")[0].InnerText == "210210") manifestoNfe.SalvarEventoUltimoEvento(_xmlRetorno.GetElementsByTagName("chNFe")[0].InnerText, ETipoEvento.CienciaDaOperacaoPeloDestinatario);
                        if (_xmlRetorno.GetElementsByTagName("tpEvento")[0].InnerText == "210220") manifestoNfe.SalvarEventoUltimoEvento(_xmlRetorno.GetElementsByTagName("chNFe")[0].InnerText, ETipoEvento.DesconhecimentoDaOpracaoPeloDestinatario);
                        if (_xmlRetorno.GetElementsByTagName("tpEvento")[0].InnerText == "210240") manifestoNfe.SalvarEventoUltimoEvento(_xmlRetorno.GetElementsByTagName("chNFe")[0].InnerText, ETipoEvento.OperacaoNaoRealizada);
                    }

                    manifestoNfe.SalvarEvento(nota);

                    // After the loop this holds the NSU of the last docZip in document order.
                    nsuZIP = long.Parse(nsu.ToString());
                }

                // Example: a page with docZips 101 to 150 and maxNSU 300 leaves nsuZIP at 150, so
                // the next call asks for documents after 150. Each page adds one stack frame,
                // since paging is done by recursion.
                if (nsuZIP <= maxNSU) {
                    ConsultaDocumentos(nsuZIP);
                }
            }
        }
        #endregion

        #region Eventos
        /// <summary>
        /// Sends a ConfirmacaoDeOperacaoPeloDestinatario event for the key with an empty
        /// justification.
        /// </summary>
        public void ConfirmaOperacao(string chave) {
            EventoServicos _evento = new EventoServicos(
                        new Dominio.Eventos.ConfirmacaoDeOperacaoPeloDestinatario(_empresa, _certificadoDigital, Ambiente, _bancoDeDados), _bancoDeDados);
            _evento.EventoOPeracao(chave, "");
        }

        /// <summary>
        /// Sends an OperacaoNaoRealizada event; justificativa is passed to EventoOPeracao
        /// unchanged.
        /// </summary>
        public void OperacaoNaoRealizada(string chave, string justificativa) {
            EventoServicos _evento = new EventoServicos(
                        new Dominio.Eventos.OperacaoNaoRealizada(_empresa, _certificadoDigital, Ambiente, _bancoDeDados), _bancoDeDados);
            _evento.EventoOPeracao(chave, justificativa);
        }
        #endregion

        /// <summary>
        /// Wraps XmlDocument.LoadXml; malformed text throws an XmlException to the caller.
        /// </summary>
        private XmlDocument ConverteStringParaXML(string retorno) {

            XmlDocument document = new XmlDocument();
            document.LoadXml(retorno);
            return document;

        }

        /// <summary>
        /// Decompresses a gzip payload, such as the bytes of a base64-decoded docZip, and reads it
        /// as text. StreamReader honours a byte order mark and otherwise assumes UTF-8.
        /// </summary>
        private string descompactar(byte[] conteudo) {

            using (var ms = new MemoryStream(conteudo)) {
                using (var gzip = new System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Decompress)) {
                    using (StreamReader reader = new StreamReader(gzip)) {
                        return reader.ReadToEnd();
                    }
                }
            }
        }

    }
}
