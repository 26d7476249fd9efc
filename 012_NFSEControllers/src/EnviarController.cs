/*
 * Sends an RPS lot file to the RecepcionarLoteRps operation and, when the service answers with a
 * protocol, starts ConsultarSitController polling with the same credentials, file path, protocol
 * and municipal registration. The file's XML is placed as is inside a hand-built SOAP envelope,
 * next to the escaped CNPJ and password. A reply without a protocol is written to the input path
 * with "arqxml" replaced by "erro", and the application closes. getBetween does the text
 * extraction for both the registration and the protocol.
 */
using System;
using System.IO;
using System.Net;
using System.Xml;
using System.Windows.Controls;
using System.Windows;
using System.Web.Services.Protocols;
using System.Security;

namespace NFSE.Controllers {
    public class EnviarController : ServerController {

        public static string SoapAction = "http://www.sistema.com.br/Sistema.Ws.Nfse/INfseService/RecepcionarLoteRps";

        public void Enviar(string cnpj, string senha, string path, Label label) {
            label.Content = "Preparando dados para envio...";
            HttpWebRequest request = CreateWebRequest(SoapAction, 0);

            XmlDocument _xml = new XmlDocument();
            // Load throws for a missing or malformed file before any request is sent.
            _xml.Load(path);
            string data = _xml.InnerXml;

            string result = "<?xml version=\"1.0\" encoding=\"utf-8\"?>" +
                       "<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\" " +
                           "xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" " +
                           "xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\">" +
                         "<soap:Body>" +
                           "<RecepcionarLoteRps xmlns=\"http://www.sistema.com.br/Sistema.Ws.Nfse\">";            
            result = result + data + "<pParam><P1 xmlns=\"http://www.sistema.com.br/Sistema.Ws.Nfse.Cn\">" + SecurityElement.Escape(cnpj) + "</P1><P2 xmlns=\"http://www.sistema.com.br/Sistema.Ws.Nfse.Cn\">" + SecurityElement.Escape(senha) + "</P2></pParam></RecepcionarLoteRps></soap:Body></soap:Envelope>";

            XmlDocument soapEnvelopeXml = new XmlDocument();
            // Parsing the combined text checks that the envelope is well-formed before it is
            // posted.
            soapEnvelopeXml.LoadXml(result);

            // Taken by text from the first unprefixed InscricaoMunicipal element and unescaped, as
            // the next requests escape it again; empty when the file uses a prefix or lacks it.
            string _insc = WebUtility.HtmlDecode(getBetween(data, "<InscricaoMunicipal>", "</InscricaoMunicipal>"));

            using (Stream stream = request.GetRequestStream())
            {
                soapEnvelopeXml.Save(stream);
            }

            using (WebResponse response = request.GetResponse())
            {
                label.Content = "Enviado";
                using (StreamReader rd = new StreamReader(response.GetResponseStream()))
                {
                    string soapResult = rd.ReadToEnd();
                    response.Close(); // frees the connection before the next request of the chain
                    // Only a Protocolo element written with exactly this namespace declaration is
                    // found; any other form gives an empty string.
                    string _protocolo = WebUtility.HtmlDecode(getBetween(soapResult, "<Protocolo xmlns=\"http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd\">", "</Protocolo>"));
                    // An empty protocol is taken as a rejected lot and sends the reply to the
                    // error file.
                    if (_protocolo != null && !_protocolo.Equals(""))
                    {
                        ConsultarSitController cts = new ConsultarSitController();
                        cts.Enviar(cnpj, senha, path, _protocolo, _insc, label);
                    }
                    else
                    {
                        Console.WriteLine(soapResult);

                        String output = path.Replace("arqxml", "erro");
                        File.Copy(path, output, true);

                        XmlDocument rtn = new XmlDocument();
                        rtn.Load(output);
                        rtn.RemoveAll();
                        File.WriteAllText(output, soapResult);

                        Application.Current.Shutdown();
                    }
                }
            }
        }

        /// <summary>
        /// Returns the text between the first strStart and the next strEnd after it, or "" when
        /// either is absent. For "&lt;a&gt;x&lt;/a&gt;&lt;a&gt;y&lt;/a&gt;" with "&lt;a&gt;" and
        /// "&lt;/a&gt;", Start is 3, End is 4, and the result is "x".
        /// </summary>
        public static string getBetween(string strSource, string strStart, string strEnd)
        {
            if (strSource.Contains(strStart) && strSource.Contains(strEnd))
            {
                int Start, End;
                Start = strSource.IndexOf(strStart, 0) + strStart.Length;
                End = strSource.IndexOf(strEnd, Start);
                return strSource.Substring(Start, End - Start);
            }
            else
            {
                return "";
            }
        }

    }

}
