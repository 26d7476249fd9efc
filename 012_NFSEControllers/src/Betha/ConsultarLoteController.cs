/*
 * Queries a previously sent RPS lot by its protocol. The provider's CNPJ, municipal registration
 * and protocol are escaped into a SOAP envelope and posted through the request built by the
 * inherited CreateWebRequest. The raw reply text is then written to the input path with "arqxml"
 * replaced by "retorno". The WPF application shuts down once the reply is on disk, so this method
 * is the last step of a run.
 */
using NFSE.Utils;
using System;
using System.IO;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Windows;
using System.Windows.Controls;
using System.Xml;
using System.Xml.Serialization;
using System.Security;

namespace NFSE.Controllers.Betha
{
    public class ConsultarLoteController : ServerController
    {
        public static string SoapAction = "http://www.betha.com.br/e-nota-contribuinte-ws/ConsultarLoteRpsEnvio";

        public void ConsultarLote(string cnpj, string path, string protocolo, string insc, X509Certificate2 certificado, Label label)
        {
            label.Content = "Consultando lote...";
            HttpWebRequest httpWebRequest = CreateWebRequest(ConsultarLoteController.SoapAction, 4);

            // SecurityElement.Escape turns <, >, &, quote and apostrophe into entities, so a value
            // such as "A&B" goes out as "A&amp;B" and cannot break the markup.
            string str = "<e:ConsultarLoteRpsEnvio xmlns:e=\"http://www.betha.com.br/e-nota-contribuinte-ws\"><!--Optional:--><Prestador>       <Cnpj>" + SecurityElement.Escape(cnpj) + "</Cnpj><!--Optional:--><InscricaoMunicipal>" + SecurityElement.Escape(insc) + "</InscricaoMunicipal></Prestador><!--Optional:--><Protocolo>" + SecurityElement.Escape(protocolo) + "</Protocolo></e:ConsultarLoteRpsEnvio>";
            string str2 = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:e=\"http://www.betha.com.br/e-nota-contribuinte-ws\"><soapenv:Header/><soapenv:Body>" + str + "</soapenv:Body></soapenv:Envelope>";

            XmlDocument soapEnvelopeXml = new System.Xml.XmlDocument();
            soapEnvelopeXml.LoadXml(str2);

            // The using block closes the request stream before GetResponse, and GetResponse is
            // where the request is actually sent.
            using (Stream stream = httpWebRequest.GetRequestStream())
            {

                soapEnvelopeXml.Save(stream);
            }
            using (WebResponse webResponse = httpWebRequest.GetResponse())
            {
                label.Content = "Aguardando retorno...";
                using (StreamReader rd = new StreamReader(webResponse.GetResponseStream()))
                {
                    string soapResult = rd.ReadToEnd();
                    // Both branches print, copy and write the reply the same way, so this check
                    // does not change the result.
                    if (soapResult.Contains("CodigoVerificacao"))
                    {
                        System.Console.WriteLine(soapResult);

                        string newPath = path.Replace("arqxml", "retorno");
                        // An existing reply file is overwritten. The copy throws when the path
                        // has no "arqxml", because source and destination are then the same file.
                        File.Copy(path, newPath, true);

                        // Loading the copy throws if the input file is not well-formed XML. The
                        // document is cleared only in memory, and the next write replaces the file
                        // with the reply.
                        XmlDocument xmlArq = new XmlDocument();
                        xmlArq.Load(newPath);
                        xmlArq.RemoveAll();

                        File.WriteAllText(newPath, soapResult);
                        Application.Current.Shutdown();
                    }
                    else
                    {
                        System.Console.WriteLine(soapResult);

                        string newPath = path.Replace("arqxml", "retorno");
                        File.Copy(path, newPath, true);

                        XmlDocument xmlArq = new XmlDocument();
                        xmlArq.Load(newPath);
                        xmlArq.RemoveAll();
                   
                        File.WriteAllText(newPath, soapResult);
                        Application.Current.Shutdown();
                    }
                }
            }
        }

    }
}
