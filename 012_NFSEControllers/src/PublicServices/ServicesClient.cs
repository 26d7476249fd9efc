using System.ServiceModel;
using System.Xml.Schema;
using System.Xml.Serialization;
using NFSE.Controllers;

namespace NFSE.PublicServices
{
    /// <summary>The Publica city-hall service contract (the CancelarNfse operation).</summary>
    [ServiceContract(Namespace = "http://service.nfse.integracao.ws.publica/", ConfigurationName = "PublicServices.Services")]
    [XmlSerializerFormat]
    public interface Services
    {
        [OperationContract(Action = "http://service.nfse.integracao.ws.publica/CancelarNfse", ReplyAction = "*")]
        [return: MessageParameter(Name = "return")]
        [return: XmlElement(Form = XmlSchemaForm.Unqualified)]
        string CancelarNfse([XmlElement(Form = XmlSchemaForm.Unqualified)] string XML);
    }

    /// <summary>Client of the Publica service at the address ServerController holds for the city.</summary>
    public class ServicesClient : ClientBase<Services>, Services
    {
        public ServicesClient()
            : base(new BasicHttpBinding(), new EndpointAddress(ServerController.Endereco((int)EPrefeitura.Itajai)))
        {
        }

        public string CancelarNfse(string XML)
        {
            return Channel.CancelarNfse(XML);
        }
    }
}
