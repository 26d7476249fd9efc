/*
 * Calls the Publica city hall's CancelarNfse SOAP operation over WCF. ServicesClient wraps the
 * request XML text in a CancelarNfseRequest and sends it with BasicHttpBinding to the address
 * ServerController gives for Itajai, with the NFSE_URL override already applied. The text of the
 * reply's return element comes back as a string.
 */
using System.ServiceModel;
using NFSE.Controllers;

namespace NFSE.PublicServices
{
    /// <summary>The Publica city-hall service contract (the CancelarNfse operation).</summary>
    [ServiceContract(Namespace = "http://service.nfse.integracao.ws.publica/", ConfigurationName = "PublicServices.Services")]
    [XmlSerializerFormat]
    public interface Services
    {
        [OperationContract(Action = "http://service.nfse.integracao.ws.publica/CancelarNfse", ReplyAction = "*")]
        CancelarNfseResponse CancelarNfse(CancelarNfseRequest request);
    }

    /// <summary>
    /// This is a wrapped message: the body is a CancelarNfse element in the service namespace,
    /// holding an unqualified XML element with the text.
    /// </summary>
    [MessageContract(WrapperName = "CancelarNfse", WrapperNamespace = "http://service.nfse.integracao.ws.publica/", IsWrapped = true)]
    public class CancelarNfseRequest
    {
        [MessageBodyMember(Namespace = "", Order = 0)]
        public string XML;
    }

    [MessageContract(WrapperName = "CancelarNfseResponse", WrapperNamespace = "http://service.nfse.integracao.ws.publica/", IsWrapped = true)]
    public class CancelarNfseResponse
    {
        [MessageBodyMember(Namespace = "", Order = 0)]
        public string @return;
    }

    /// <summary>Client of the Publica service at the address ServerController holds for the city.</summary>
    public class ServicesClient : ClientBase<Services>
    {
        /// <summary>
        /// The address is read once, when the client is built, so a later change to NFSE_URL
        /// reaches only clients created afterwards.
        /// </summary>
        public ServicesClient()
            : base(new BasicHttpBinding(), new EndpointAddress(ServerController.Endereco((int)EPrefeitura.Itajai)))
        {
        }

        public string CancelarNfse(string XML)
        {
            return Channel.CancelarNfse(new CancelarNfseRequest { XML = XML }).@return;
        }
    }
}
