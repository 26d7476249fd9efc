/*
 * Sends one event, built by an IEvento for an invoice key, to the event reception web service and
 * acts on the returned status. The certificate is chosen by the serial number the event supplies.
 * The four cStat codes listed in the check save the event through the IEvento and stamp the
 * company's last event time. Any other code writes the sent and returned XML to DownloadXML under
 * per-key file names and sends the code and reason to JRLogController.
 */
using System.Xml;
using WebServiceNFe.NFeRecepcaoEvento4;
using WebServiceNFe.Dominio;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using WebServiceNFe.Repositorio;

namespace WebServiceNFe.Servicos
{
    public class EventoServicos
    {
        private Interfaces.IEvento _evento;
        private readonly Banco _banco;
        private readonly Empresa _empresa;

        public EventoServicos(Interfaces.IEvento evento, Banco banco)
        {
            this._evento = evento;
            this._banco = banco;
            // A new Empresa is loaded from the database here, separate from the one the IEvento
            // returns for logging.
            this._empresa = new Empresa(banco);
        }

        public int EventoOPeracao(string chave, string justificativa)
        {
            NFeRecepcaoEvento4SoapClient retorno = new NFeRecepcaoEvento4SoapClient();
            var documento = _evento.CriarXML(chave, justificativa);

            retorno.ClientCredentials.ClientCertificate.SetCertificate(StoreLocation.CurrentUser, StoreName.My, X509FindType.FindBySerialNumber, _evento.ObterSerieDoCertificadoDigital());
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            var result = retorno.nfeRecepcaoEventoNF(documento);

            var doc = new XmlDocument();
            doc.LoadXml(result.OuterXml);

            // Index 1 takes the second cStat, the one inside the event result; a batch rejected
            // whole has only its own status, at index 0.
            string status = (doc.GetElementsByTagName("cStat")[1] ?? doc.GetElementsByTagName("cStat")[0]).InnerText;
            if (status != "573" && status != "135" && status != "655" && status != "650")
            {
                documento.Save(_evento.ObterCaminhoParaSalvar() + @"\DownloadXML\EventoEnvioChave_" + chave + ".xml");
                doc.Save(_evento.ObterCaminhoParaSalvar() + @"\DownloadXML\EventoChave_" + chave + ".xml");

                var log = new JRLogController(_evento.ObterEmpresaSelecionada());
                log.EnviarErro("cStat : " + status + "\n xMotivo : " + (doc.GetElementsByTagName("xMotivo")[1] ?? doc.GetElementsByTagName("xMotivo")[0]).InnerText);
            }
            else
            {
                _evento.SalvarEvento(chave);

                var empresaRepositorio = new EmpresaRepositorio(_banco, _empresa);
                empresaRepositorio.SalvarDataHoraDoUltimoEvento();

                var manifestosNFeRepositorio = new ManifestoNFeRepositorio(_banco, _empresa);
                manifestosNFeRepositorio.ManifestoSalvarLogsDeEventos(_evento.ObterTipoDeEvento(), status + " - " + doc.GetElementsByTagName("xMotivo")[1].InnerText);
            }

            // The status is returned as an integer, so a non-numeric cStat throws FormatException.
            return int.Parse(status);
        }
    }
}
