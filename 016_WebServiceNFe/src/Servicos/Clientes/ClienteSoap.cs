using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace WebServiceNFe.Servicos.Clientes
{
    /// <summary>
    /// O que os clientes dos webservices da SEFAZ têm em comum: o endereço (SEFAZ_URL, quando
    /// definido, troca esquema, host e porta do endereço nacional e mantém o caminho), o binding
    /// SOAP 1.2 e a troca de mensagens com o conteúdo nfeDadosMsg.
    /// </summary>
    internal static class ClienteSoap
    {
        public static EndpointAddress Endereco(string endereco)
        {
            var uri = new Uri(endereco);
            string substituto = Environment.GetEnvironmentVariable("SEFAZ_URL");
            if (!string.IsNullOrEmpty(substituto))
            {
                var novo = new Uri(substituto);
                uri = new UriBuilder(uri) { Scheme = novo.Scheme, Host = novo.Host, Port = novo.Port }.Uri;
            }
            return new EndpointAddress(uri);
        }

        public static Binding Binding(string endereco)
        {
            var texto = new TextMessageEncodingBindingElement(MessageVersion.Soap12, Encoding.UTF8);
            texto.ReaderQuotas = XmlDictionaryReaderQuotas.Max;
            HttpTransportBindingElement transporte = Endereco(endereco).Uri.Scheme == Uri.UriSchemeHttps
                ? new HttpsTransportBindingElement { RequireClientCertificate = true }
                : new HttpTransportBindingElement();
            transporte.MaxReceivedMessageSize = int.MaxValue;
            transporte.MaxBufferSize = int.MaxValue;
            return new CustomBinding(texto, transporte);
        }

        /// <summary>
        /// Monta a mensagem com o corpo escrito por <paramref name="escrever"/>, envia e devolve o
        /// elemento de resultado do corpo da resposta (o filho do elemento de resposta, quando há).
        /// </summary>
        public static XElement Trocar(Func<Message, Message> enviar, string acao, Action<XmlDictionaryWriter> escrever)
        {
            var pedido = Message.CreateMessage(MessageVersion.Soap12, acao, new Corpo(escrever));
            var resposta = enviar(pedido);
            if (resposta.IsFault)
                throw new FaultException(MessageFault.CreateFault(resposta, int.MaxValue), acao);
            using (var leitor = resposta.GetReaderAtBodyContents())
            {
                leitor.MoveToContent();
                return (XElement)XNode.ReadFrom(leitor);
            }
        }

        private class Corpo : BodyWriter
        {
            private readonly Action<XmlDictionaryWriter> _escrever;
            public Corpo(Action<XmlDictionaryWriter> escrever) : base(true) { _escrever = escrever; }
            protected override void OnWriteBodyContents(XmlDictionaryWriter writer) => _escrever(writer);
        }
    }
}
