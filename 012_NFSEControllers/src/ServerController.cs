using System;
using System.Collections.Generic;
using System.Net;

namespace NFSE.Controllers
{
    /// <summary>
    /// Base of every controller: holds the addresses of the NFS-e services and builds the SOAP
    /// request for one of them. Where NFSE_URL is set, its scheme, host and port replace the
    /// address's, and the path stays.
    /// </summary>
    public class ServerController
    {
        // 0: sistema.com.br service; 2 to 5: Betha's send, situation, lot and cancel;
        // (int)EPrefeitura: the Publica city's service.
        private static readonly Dictionary<int, string> Enderecos = new Dictionary<int, string>
        {
            { 0, "http://www.sistema.com.br/Sistema.Ws.Nfse/NfseService.svc" },
            { 2, "http://e-gov.betha.com.br/e-nota-contribuinte-ws/recepcionarLoteRps" },
            { 3, "http://e-gov.betha.com.br/e-nota-contribuinte-ws/consultarSituacaoLoteRps" },
            { 4, "http://e-gov.betha.com.br/e-nota-contribuinte-ws/consultarLoteRps" },
            { 5, "http://e-gov.betha.com.br/e-nota-contribuinte-ws/cancelarNfse" },
            { (int)EPrefeitura.Itajai, "http://nfse.itajai.sc.gov.br/nfse_integracao/Services" },
        };

        public static string Endereco(int index)
        {
            return Local(Enderecos[index]);
        }

        /// <summary>Points an http(s) address of a city hall at NFSE_URL when it is set.</summary>
        public static string Local(string endereco)
        {
            string local = Environment.GetEnvironmentVariable("NFSE_URL");
            if (string.IsNullOrEmpty(local) || !endereco.StartsWith("http", StringComparison.OrdinalIgnoreCase))
                return endereco;
            return local.TrimEnd('/') + new Uri(endereco).PathAndQuery;
        }

        public HttpWebRequest CreateWebRequest(string soapAction, int index)
        {
            HttpWebRequest webRequest = (HttpWebRequest)WebRequest.Create(Endereco(index));
            webRequest.Headers.Add("SOAPAction", soapAction);
            webRequest.ContentType = "text/xml;charset=\"utf-8\"";
            webRequest.Accept = "text/xml";
            webRequest.Method = "POST";
            return webRequest;
        }
    }
}
