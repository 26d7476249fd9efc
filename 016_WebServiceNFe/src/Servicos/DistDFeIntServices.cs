/*
 * Queries the NFeDistribuicaoDFe web service for documents tied to the company's CNPJ and stores
 * what comes back. Requests carry the environment, the CNPJ and an NSU. They go through a SOAP
 * client that authenticates with the certificate found by serial number in the current user's
 * store. Each docZip in the response is unpacked into a NotaFiscalEletronica and routed by schema
 * to ManifestoNFeRepositorio, and sync timestamps are updated through EmpresaRepositorio. One
 * entry point probes the fifteen NSUs after the stored maximum; the other pages by ultNSU until
 * the batch reaches maxNSU.
 */
using System;
using System.Linq;
using System.Text;
using System.Xml;
using WebServiceNFe.NFeDistribuicaoDFe;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Xml.Linq;
using WebServiceNFe.Dominio;
using System.IO;
using System.Xml.Serialization;
using WebServiceNFe.Repositorio;
using WebServiceNFe.Compartilhado;
using System.Reflection;

namespace WebServiceNFe.Servicos
{
    public class DistDFeIntServices
    {
        public readonly Empresa _empresa;
        public readonly Dominio.Enum.EAmiente _ambiente;
        private readonly X509Certificate2 _certificadoDigital;
        private readonly Banco _bancoDeDados;
        /// <summary>
        /// Folder of the running assembly; response files are written to its DownloadXML subfolder.
        /// </summary>
        public readonly string _caminhoArquivo = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

        public DistDFeIntServices(Banco banco, Empresa empresa, X509Certificate2 certificadoDigital, Dominio.Enum.EAmiente ambiente)
        {
            _empresa = empresa;
            _ambiente = ambiente;
            _certificadoDigital = certificadoDigital;
            _bancoDeDados = banco;
        }

        /// <summary>
        /// Builds the distNSU request. ultNSU is zero-padded to 15 digits, so 1234 becomes
        /// 000000000001234. tpAmb is the enum's integer value, and CNPJ is the digits-only Cnpj
        /// from Empresa.
        /// </summary>
        private XmlDocument CriarXML_distNSU(long ultNSU)
        {
            var sb = new StringBuilder();

            sb.Append(@"<?xml version=""1.0"" encoding=""UTF-8""?>");
            sb.Append(@"<distDFeInt xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.01"">");
            sb.Append(@"<tpAmb>" + ((int)_ambiente).ToString() + "</tpAmb>");
            sb.Append(@"<CNPJ>" + _empresa.Cnpj + "</CNPJ>");
            sb.Append(@"<distNSU>");
            sb.Append(@"<ultNSU>" + ultNSU.ToString("000000000000000") + "</ultNSU>");
            sb.Append(@"</distNSU>");
            sb.Append(@"</distDFeInt>");

            var XML = new XmlDocument();
            XML.LoadXml(sb.ToString());

            return XML;
        }

        /// <summary>
        /// Strips the default namespace from the text before deserialising, because the XmlRoot and
        /// XmlElement attributes on DistDFeInt declare no namespace and elements in the portal
        /// namespace would not match them.
        /// </summary>
        private DistDFeInt DeserializaXML(string arquivoXML)
        {

            var xRoot = new XmlSerializer(typeof(DistDFeInt));
            var xmlString = arquivoXML.Replace("xmlns=\"http://www.portalfiscal.inf.br/nfe\"", "");
            var eventoDeserializado = xRoot.Deserialize(new StringReader(xmlString));

            return (DistDFeInt)eventoDeserializado;
        }

        /// <summary>
        /// Sends one distNSU request for the given last NSU. It saves the raw response to
        /// DownloadXML\EventosNSU.xml, replacing that file each call, and stamps the last sync time
        /// before returning the parsed result.
        /// </summary>
        private DistDFeInt ObterEventosPorNSU(long nsu)
        {
            XmlDocument distribuicaoDoEvento = CriarXML_distNSU(nsu);
            XElement xmlConsulta = XElement.Parse(distribuicaoDoEvento.InnerXml);

            // Enables TLS 1.0, 1.1 and 1.2 for the whole process, so the setting also applies to
            // every later connection.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            NFeDistribuicaoDFeSoapClient nFeDistribuicaoDFe = new NFeDistribuicaoDFeSoapClient();
            nFeDistribuicaoDFe.ClientCredentials.ClientCertificate.SetCertificate(StoreLocation.CurrentUser, StoreName.My, X509FindType.FindBySerialNumber, _certificadoDigital.SerialNumber);
            XElement retorno = nFeDistribuicaoDFe.nfeDistDFeInteresse(xmlConsulta);
            var XML = new XmlDocument();
            XML.LoadXml(retorno.ToString());
            retorno.Save(_caminhoArquivo + @"\DownloadXML\EventosNSU.xml");

            DistDFeInt resultado = DeserializaXML(XML.OuterXml);

            var repositorioEmpresa = new EmpresaRepositorio(_bancoDeDados, _empresa);
            repositorioEmpresa.SalvarDataHoraUltimaSincronizacao();

            var manifestosNFeRepositorio = new ManifestoNFeRepositorio(_bancoDeDados, _empresa);
            manifestosNFeRepositorio.ManifestoSalvarLogsDeEventos("distNSU", resultado.CodigoDeEstado.ToString() + "-" + resultado.Motivo);

            return resultado;
        }

        /// <summary>
        /// Sends a request with ultNSU 0 and reads maxNSU straight from the response XML, without
        /// deserialising. Status 656 is raised as AlertaException with its code and reason, and a
        /// response without maxNSU gives 0.
        /// </summary>
        public long ConsultarUltimoNSU()
        {
            XmlDocument distribuicaoDoEvento = CriarXML_distNSU(0);
            XElement xmlConsulta = XElement.Parse(distribuicaoDoEvento.InnerXml);

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            NFeDistribuicaoDFeSoapClient nFeDistribuicaoDFe = new NFeDistribuicaoDFeSoapClient();
            nFeDistribuicaoDFe.ClientCredentials.ClientCertificate.SetCertificate(StoreLocation.CurrentUser, StoreName.My, X509FindType.FindBySerialNumber, _certificadoDigital.SerialNumber);
            XElement retorno = nFeDistribuicaoDFe.nfeDistDFeInteresse(xmlConsulta);

            var XML = new XmlDocument();
            XML.LoadXml(retorno.ToString());

            if (XML.GetElementsByTagName("cStat")[0].InnerText == "656")
                throw new AlertaException("Codigo : " + XML.GetElementsByTagName("cStat")[0].InnerText + "\nDescricao : " + XML.GetElementsByTagName("xMotivo")[0].InnerText);

            if (XML.GetElementsByTagName("maxNSU").Count > 0)
            {
                return long.Parse(XML.GetElementsByTagName("maxNSU")[0].InnerText);
            }
            return 0;
        }

        /// <summary>
        /// Builds the request with ConsultaPorNSU for the given NSU and stores each document in the
        /// reply.
        /// </summary>
        private void PuxarEventosVinculadosAoCNPJPorNSU(long nsu)
        {
            var manifestosNFeRepositorio = new ManifestoNFeRepositorio(_bancoDeDados, _empresa);
            Dominio.Eventos.ConsultaPorNSU consultaPorNSU = new Dominio.Eventos.ConsultaPorNSU(_empresa, _certificadoDigital, _ambiente, _bancoDeDados);
            XElement xmlConsulta = XElement.Parse(consultaPorNSU.CriarXML(nsu, "").InnerXml);
            NFeDistribuicaoDFeSoapClient nFeDistribuicaoDFe = new NFeDistribuicaoDFeSoapClient();

            nFeDistribuicaoDFe.ClientCredentials.ClientCertificate.SetCertificate(StoreLocation.CurrentUser, StoreName.My, X509FindType.FindBySerialNumber, _certificadoDigital.SerialNumber);
            var teste = nFeDistribuicaoDFe.nfeDistDFeInteresseAsync(xmlConsulta);
            XElement retorno = null;
            // Result waits for the asynchronous call to finish; a faulted call throws here, and
            // the catch ends the method without storing anything.
            try
            {
                do
                {
                    if (teste.Result.ToString() != "{Ainda não computado}")
                    {
                        retorno = teste.Result.Body.nfeDistDFeInteresseResult;
                    }
                }
                while (teste.Result.ToString() == "{Ainda não computado}");
            }
            catch
            {
                return;
            }

            if (retorno != null)
            {
                var XML = new XmlDocument();
                XML.LoadXml(retorno.ToString());

                // Writes to the same file as ObterEventosPorNSU, so each probe replaces the
                // previous copy.
                retorno.Save(_caminhoArquivo + @"\DownloadXML\EventosNSU.xml");

                DistDFeInt resultado = DeserializaXML(XML.OuterXml);

                // An NSU with no document (137) ends only its own probe; any other response without a
                // batch is raised with its status code and reason.
                if (resultado.loteDistDFeInt == null && resultado.CodigoDeEstado == 137)
                    return;
                if (resultado.loteDistDFeInt == null)
                    throw new AlertaException("Codigo : " + resultado.CodigoDeEstado.ToString() + "\nDescricao : " + resultado.Motivo);

                foreach (var item in resultado.loteDistDFeInt.DocZip)
                {
                    XmlDocument XMLdescompactado = item.ObterArquivoXMLDescompactado();

                    NotaFiscalEletronica notaFiscal = new NotaFiscalEletronica();
                    notaFiscal.AdicionarSchema(item.Schema);
                    notaFiscal.NSU = item.NSU;
                    notaFiscal.CarregarChaveDoXML(XMLdescompactado);

                    // Summaries and full invoices upsert the invoice row with their header data (the
                    // status code only from summaries). The recipient's own events update its last event
                    // code; the issuer's (CC-e, cancellation) leave it as it is. Every document is also
                    // stored in the NSU table.
                    if (notaFiscal.Schema.Contains("resNFe_v") || notaFiscal.Schema.Contains("procNFe_v"))
                    {
                        notaFiscal.CarregarDadosDoXML(XMLdescompactado);
                        if (notaFiscal.Schema.Contains("resNFe_v"))
                            notaFiscal.CarregarCodigoDeSituacao(XMLdescompactado);
                        manifestosNFeRepositorio.Salvar(notaFiscal);
                    }
                    else if (notaFiscal.Schema.Contains("procEventoNFe"))
                    {
                        notaFiscal.CarregarCodigoDeEvento(XMLdescompactado);
                        if (notaFiscal.UltimoEventoCodigo > 0)
                            manifestosNFeRepositorio.SalvarEventoUltimoEvento(notaFiscal.Chave, notaFiscal.UltimoEventoCodigo);
                    }

                    manifestosNFeRepositorio.SalvarEvento(notaFiscal);
                }
            }
        }

        /// <summary>
        /// Probes ultimoNSU+1 through ultimoNSU+15 one at a time; a stored maximum of 500 gives 501
        /// through 515. A probe answered with 137 ends only that probe. Any other response without
        /// a batch throws AlertaException, which skips the remaining probes and the timestamp
        /// update.
        /// </summary>
        public void PuxarEventosVinculadosAoCNPJPorNSU()
        {
            var manifestosNFeRepositorio = new ManifestoNFeRepositorio(_bancoDeDados, _empresa);
            long ultimoNSU = manifestosNFeRepositorio.ObterUltimoNSU();
            for (int i = 1; i <= 15; i++)
                PuxarEventosVinculadosAoCNPJPorNSU(ultimoNSU + i);

            var repositorioEmpresa = new EmpresaRepositorio(_bancoDeDados, _empresa);
            repositorioEmpresa.SalvarDataHoraUltimaSincronizacaoPorNSU();
        }

        /// <summary>
        /// Requests everything after the stored maximum NSU and saves each document as the per-NSU
        /// path does. It then recurses while the last docZip's NSU differs from maxNSU. Each round
        /// re-reads ObterUltimoNSU, which the SalvarEvento inserts have just raised; a batch ending
        /// at 150 with maxNSU 300 makes the next request start from 150.
        /// </summary>
        public void PuxarEventosVinculadosAoCNPJ()
        {
            var manifestosNFeRepositorio = new ManifestoNFeRepositorio(_bancoDeDados, _empresa);
            long ultimoNSU = manifestosNFeRepositorio.ObterUltimoNSU();

            DistDFeInt resultado = ObterEventosPorNSU(ultimoNSU);

            // Unlike the per-NSU probe, any response without a batch is raised as AlertaException
            // here, whatever its status.
            if (resultado.loteDistDFeInt == null)
                throw new AlertaException("Codigo : " + resultado.CodigoDeEstado.ToString() + "\nDescricao : " + resultado.Motivo);

            foreach (var item in resultado.loteDistDFeInt.DocZip)
            {
                XmlDocument XML = item.ObterArquivoXMLDescompactado();

                NotaFiscalEletronica notaFiscal = new NotaFiscalEletronica();
                notaFiscal.AdicionarSchema(item.Schema);
                notaFiscal.NSU = item.NSU;
                notaFiscal.CarregarChaveDoXML(XML);

                if (item.Schema.Contains("resNFe_v") || item.Schema.Contains("procNFe_v"))
                {
                    notaFiscal.CarregarDadosDoXML(XML);
                    if (item.Schema.Contains("resNFe_v"))
                        notaFiscal.CarregarCodigoDeSituacao(XML);
                    manifestosNFeRepositorio.Salvar(notaFiscal);
                }
                else if (item.Schema.Contains("procEventoNFe"))
                {
                    notaFiscal.CarregarCodigoDeEvento(XML);
                    if (notaFiscal.UltimoEventoCodigo > 0)
                        manifestosNFeRepositorio.SalvarEventoUltimoEvento(notaFiscal.Chave, notaFiscal.UltimoEventoCodigo);
                }

                manifestosNFeRepositorio.SalvarEvento(notaFiscal);
            }

            if (resultado.loteDistDFeInt.DocZip.LastOrDefault().NSU != resultado.MaximoNSU)
                PuxarEventosVinculadosAoCNPJ();
        }
    }
}
