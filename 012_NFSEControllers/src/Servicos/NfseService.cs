/*
 * Calls ConsultarSituacaoLoteRps on the sistema.com.br NFS-e service through an ASMX-style SOAP
 * proxy. The query (provider CNPJ, municipal registration and lot protocol) and the credential
 * pair go out as document/literal wrapped parameters. The reply is deserialized into the lot
 * number, its situation and any return messages. The constructor takes the URL from
 * ServerController index 0, so NFSE_URL can redirect it.
 */
using System.Web.Services;
using System.Web.Services.Description;
using System.Web.Services.Protocols;
using System.Xml.Serialization;
using NFSE.Controllers;

namespace NFSE.Servicos
{
    /// <summary>
    /// SOAP proxy of the sistema.com.br NFS-e service (the ConsultarSituacaoLoteRps operation),
    /// at the address ServerController holds under index 0.
    /// </summary>
    [WebServiceBinding(Name = "BasicHttpBinding_INfseService", Namespace = "http://www.sistema.com.br/Sistema.Ws.Nfse")]
    public class NfseService : SoapHttpClientProtocol
    {
        public NfseService()
        {
            // Url can still be reassigned after construction; the value set here already carries
            // the NFSE_URL scheme, host and port when that variable is set.
            Url = ServerController.Endereco(0);
        }

        [SoapDocumentMethod("http://www.sistema.com.br/Sistema.Ws.Nfse/INfseService/ConsultarSituacaoLoteRps",
            RequestNamespace = "http://www.sistema.com.br/Sistema.Ws.Nfse", ResponseNamespace = "http://www.sistema.com.br/Sistema.Ws.Nfse",
            Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        [return: XmlElement("ConsultarSituacaoLoteRpsResult")]
        public ConsultarSituacaoLoteRpsResposta ConsultarSituacaoLoteRps(ConsultarSituacaoLoteRpsEnvio ConsultarSituacaoLoteRpsEnvio, ddDuasStrings pParam)
        {
            // Invoke serializes the two arguments in this order, matching the parameters, and
            // returns the outputs with the return value at index 0. A SOAP fault is raised by
            // Invoke as an exception, so the cast runs only on a real reply.
            object[] resultado = Invoke("ConsultarSituacaoLoteRps", new object[] { ConsultarSituacaoLoteRpsEnvio, pParam });
            return (ConsultarSituacaoLoteRpsResposta)resultado[0];
        }
    }

    [XmlType(Namespace = "http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd")]
    public class tcIdentificacaoPrestador
    {
        public string Cnpj;
        public string InscricaoMunicipal;
    }

    [XmlType(Namespace = "http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd")]
    public class ConsultarSituacaoLoteRpsEnvio
    {
        public tcIdentificacaoPrestador Prestador;
        public string Protocolo;
    }

    [XmlType(Namespace = "http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd")]
    public class tcMensagemRetorno
    {
        public string Codigo;
        public string Mensagem;
    }

    [XmlType(Namespace = "http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd")]
    public class ConsultarSituacaoLoteRpsResposta
    {
        public string NumeroLote;
        public sbyte Situacao;
        /// <summary>
        /// Each entry is a MensagemRetorno element inside ListaMensagemRetorno; the array stays
        /// null when the reply has no such list.
        /// </summary>
        [XmlArrayItem("MensagemRetorno")]
        public tcMensagemRetorno[] ListaMensagemRetorno;
    }

    /// <summary>The service's credentials: P1 the CNPJ, P2 the password.</summary>
    [XmlType(Namespace = "http://www.sistema.com.br/Sistema.Ws.Nfse.Cn")]
    public class ddDuasStrings
    {
        public string P1;
        public string P2;
    }
}
