/*
 * Sends a signed envEvento to the national NFeRecepcaoEvento4 service and returns the retEnvEvento
 * as an XmlNode. The binding and address come from ClienteSoap, the body is nfeDadosMsg with the
 * event inside, and the first child of the reply's result is reparsed into a new XmlDocument.
 */
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Xml;
using WebServiceNFe.Servicos.Clientes;

namespace WebServiceNFe.NFeRecepcaoEvento4
{
    /// <summary>Contrato do webservice NFeRecepcaoEvento4 (Ambiente Nacional).</summary>
    [ServiceContract(Namespace = NFeRecepcaoEvento4SoapClient.Namespace)]
    public interface NFeRecepcaoEvento4Soap
    {
        [OperationContract(Action = NFeRecepcaoEvento4SoapClient.Namespace + "/nfeRecepcaoEvento", ReplyAction = "*")]
        Message nfeRecepcaoEventoNF(Message request);
    }

    /// <summary>
    /// Cliente da recepção de eventos: envia o envEvento e devolve o retEnvEvento.
    /// </summary>
    public class NFeRecepcaoEvento4SoapClient : ClientBase<NFeRecepcaoEvento4Soap>
    {
        public const string Namespace = "http://www.portalfiscal.inf.br/nfe/wsdl/NFeRecepcaoEvento4";
        public const string EnderecoNacional = "https://www.nfe.fazenda.gov.br/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx";

        public NFeRecepcaoEvento4SoapClient() : base(ClienteSoap.Binding(EnderecoNacional), ClienteSoap.Endereco(EnderecoNacional)) { }

        public XmlNode nfeRecepcaoEventoNF(XmlNode nfeDadosMsg)
        {
            // A whole XmlDocument is reduced to its root element so that its XML declaration is
            // not written into the SOAP body; any other node is sent as given.
            var conteudo = nfeDadosMsg is XmlDocument documento ? documento.DocumentElement : nfeDadosMsg;
            var resposta = ClienteSoap.Trocar(Channel.nfeRecepcaoEventoNF, Namespace + "/nfeRecepcaoEvento", w =>
            {
                w.WriteStartElement("nfeDadosMsg", Namespace);
                conteudo.WriteTo(w);
                w.WriteEndElement();
            });
            // nfeRecepcaoEventoNFResult / retEnvEvento
            var xml = new XmlDocument();
            // Trocar returns nfeRecepcaoEventoNFResult; its first child, retEnvEvento, is turned
            // back into DOM form. First throws if the result element is empty.
            xml.LoadXml(resposta.Elements().First().ToString());
            return xml.DocumentElement;
        }
    }
}
