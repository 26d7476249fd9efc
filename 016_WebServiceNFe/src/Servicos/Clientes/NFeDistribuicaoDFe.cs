/*
 * Sends a distDFeInt request to the national NFeDistribuicaoDFe service and returns the
 * retDistDFeInt element. The binding and address come from ClienteSoap, so SEFAZ_URL can redirect
 * the client. The request is written inside nfeDistDFeInteresse and nfeDadosMsg elements and sent
 * by ClienteSoap.Trocar, and two levels of the reply are unwrapped. The async method runs the same
 * call on the thread pool and wraps the result in the Response and ResponseBody classes.
 */
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Threading.Tasks;
using System.Xml.Linq;
using WebServiceNFe.Servicos.Clientes;

namespace WebServiceNFe.NFeDistribuicaoDFe
{
    /// <summary>Contrato do webservice NFeDistribuicaoDFe (Ambiente Nacional).</summary>
    [ServiceContract(Namespace = NFeDistribuicaoDFeSoapClient.Namespace)]
    public interface NFeDistribuicaoDFeSoap
    {
        [OperationContract(Action = NFeDistribuicaoDFeSoapClient.Namespace + "/nfeDistDFeInteresse", ReplyAction = "*")]
        Message nfeDistDFeInteresse(Message request);
    }

    public class nfeDistDFeInteresseResponse
    {
        public nfeDistDFeInteresseResponseBody Body;
    }

    public class nfeDistDFeInteresseResponseBody
    {
        public XElement nfeDistDFeInteresseResult;
    }

    /// <summary>
    /// Cliente da distribuição de DF-e de interesse: envia o distDFeInt e devolve o retDistDFeInt.
    /// </summary>
    public class NFeDistribuicaoDFeSoapClient : ClientBase<NFeDistribuicaoDFeSoap>
    {
        public const string Namespace = "http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe";
        public const string EnderecoNacional = "https://www1.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx";

        public NFeDistribuicaoDFeSoapClient() : base(ClienteSoap.Binding(EnderecoNacional), ClienteSoap.Endereco(EnderecoNacional)) { }

        public XElement nfeDistDFeInteresse(XElement nfeDadosMsg)
        {
            // Trocar returns the response element, and taking the first child twice reaches
            // retDistDFeInt. First throws InvalidOperationException if either level is empty.
            var resposta = ClienteSoap.Trocar(Channel.nfeDistDFeInteresse, Namespace + "/nfeDistDFeInteresse", w =>
            {
                w.WriteStartElement("nfeDistDFeInteresse", Namespace);
                w.WriteStartElement("nfeDadosMsg", Namespace);
                // The caller's element is copied as it is, with its own namespace, inside
                // nfeDadosMsg.
                nfeDadosMsg.WriteTo(w);
                w.WriteEndElement();
                w.WriteEndElement();
            });
            // nfeDistDFeInteresseResponse / nfeDistDFeInteresseResult / retDistDFeInt
            return resposta.Elements().First().Elements().First();
        }

        public Task<nfeDistDFeInteresseResponse> nfeDistDFeInteresseAsync(XElement nfeDadosMsg)
        {
            // The blocking call occupies a pool thread, and any fault surfaces when the task is
            // awaited.
            return Task.Run(() => new nfeDistDFeInteresseResponse
            {
                Body = new nfeDistDFeInteresseResponseBody { nfeDistDFeInteresseResult = nfeDistDFeInteresse(nfeDadosMsg) }
            });
        }
    }
}
