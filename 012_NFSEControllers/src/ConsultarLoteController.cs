/*
 * Sends a ConsultarLoteRps SOAP request for one protocol, saves the service's reply beside the
 * input file, then closes the application. The envelope carries the provider's CNPJ and municipal
 * registration, the protocol, and the CNPJ and password as P1 and P2. A reply containing
 * "CodigoVerificacao" is written to the input path with "arqxml" replaced by "retorno". Any other
 * reply goes to the same path with "erro" instead. ConsultarSitController calls it once a lot
 * reaches situation 4.
 */
using System;
using System.Linq;
using System.IO;
using System.Windows;
using System.Net;
using System.Xml;
using System.Windows.Controls;
using System.Security;

namespace NFSE.Controllers
{
    public class ConsultarLoteController : ServerController
    {
        public static string SoapAction = "http://www.sistema.com.br/Sistema.Ws.Nfse/INfseService/ConsultarLoteRps";

        public void ConsultarLote(string cnpj, string senha, string path, string protocolo, string insc, Label label)
        {
            label.Content = "Consultando lote...";
            
            HttpWebRequest request = CreateWebRequest(SoapAction, 0);
            // Each value goes through SecurityElement.Escape, so a password with & or < still
            // yields well-formed XML. The cnpj appears twice, under Prestador and as P1.
            string saida = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:sis=\"http://www.sistema.com.br/Sistema.Ws.Nfse\" xmlns:nfse=\"http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd\" xmlns:sis1=\"http://www.sistema.com.br/Sistema.Ws.Nfse.Cn\">\r\n   <soapenv:Header/>\r\n   <soapenv:Body>\r\n      <sis:ConsultarLoteRps>\r\n         <!--Optional:-->\r\n         <sis:ConsultarLoteRpsEnvio>\r\n            <!--Optional:-->\r\n            <nfse:Prestador>\r\n               <!--Optional:-->\r\n               <nfse:Cnpj>" + SecurityElement.Escape(cnpj) + "</nfse:Cnpj>\r\n               <!--Optional:-->\r\n               <nfse:InscricaoMunicipal>" + SecurityElement.Escape(insc) + "</nfse:InscricaoMunicipal>\r\n            </nfse:Prestador>\r\n            <!--Optional:-->\r\n            <nfse:Protocolo>" + SecurityElement.Escape(protocolo) + "</nfse:Protocolo>\r\n         </sis:ConsultarLoteRpsEnvio>\r\n         <!--Optional:-->\r\n         <sis:pParam>\r\n            <!--Optional:-->\r\n            <sis1:P1>" + SecurityElement.Escape(cnpj) + "</sis1:P1>\r\n            <!--Optional:-->\r\n            <sis1:P2>" + SecurityElement.Escape(senha) + "</sis1:P2>\r\n         </sis:pParam>\r\n      </sis:ConsultarLoteRps>\r\n   </soapenv:Body>\r\n</soapenv:Envelope>";
            XmlDocument soapEnvelopeXml = new XmlDocument();
            // Parsing first means a malformed envelope throws before any connection is opened.
            soapEnvelopeXml.LoadXml(@saida);
            using (Stream stream = request.GetRequestStream())
            {
                soapEnvelopeXml.Save(stream);
            }

            using (WebResponse response = request.GetResponse())
            {
                label.Content = "Aguardando retorno...";

                using (StreamReader rd = new StreamReader(response.GetResponseStream()))
                {
                    String soapResult = rd.ReadToEnd();

                    // Success is decided by a plain substring search on the raw reply text, not by
                    // reading its XML.
                    if (soapResult.Contains("CodigoVerificacao"))
                    {
                        Console.WriteLine(soapResult);

                        // A reply file from an earlier run is overwritten.
                        String output = path.Replace("arqxml", "retorno");
                        File.Copy(path, output, true);                        

                        XmlDocument rtn = new XmlDocument();
                        // Load throws if the copied input is not well-formed XML, so the reply is
                        // only written when the input file is XML.
                        rtn.Load(output);
                        rtn.RemoveAll();
                        // The copy's content is replaced by the raw reply text; the loaded
                        // document is never saved.
                        File.WriteAllText(output, soapResult);

                        Application.Current.Shutdown();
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
    }
}
