/*
 * Sends RPS to the municipal web service and stores the reply. GerarNfs signs InfRps with the
 * signature placed in EnviarLoteRpsEnvio, while DownloadXML places it in Rps. Each saves the
 * signed text over the input path, wraps it as CDATA in a SOAP envelope and posts it through the
 * inherited CreateWebRequest with the constructor's EPrefeitura value. Each then turns the reply
 * back into plain markup and shuts the application down. GerarNfs writes to the input path with
 * "arqxml" replaced by "retorno"; DownloadXML writes to retorno.xml in the input's folder.
 */
using System;
using NFSE.Utils;
using System.IO;
using System.Net;
using System.Xml.Serialization;
using System.Xml;
using System.Windows.Controls;
using System.Windows;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Web;

namespace NFSE.Controllers.Publica
{
    public class PublicaGerarNfsController : ServerController
    {
        private static string SoapAction = "http://service.nfse.integracao.ws.publica/GerarNfse";

        EPrefeitura _prefeitura;
        public PublicaGerarNfsController(EPrefeitura prefeitura)
        {
            _prefeitura = prefeitura;
        }

        public void GerarNfs(string path, Label label, X509Certificate2 certificado)
        {
            label.Content = "Gerando NFS...";
            HttpWebRequest httpWebRequest = CreateWebRequest(PublicaGerarNfsController.SoapAction, (int)_prefeitura);
            AssinaturaDigital assinatura = new AssinaturaDigital();

            // Assinar XML
            XmlDocument xmlAssinado = assinatura.XMLAssinatura(path,"InfRps", certificado, "EnviarLoteRpsEnvio","");

            var str = xmlAssinado.InnerXml;
            var doc = new XmlDocument();
            // Saving over the input means the file on disk is the signed version even if the
            // request later fails.
            doc.LoadXml(str);
            doc.Save(path);

            // Inicializar Validação
            Validar val = new Validar();

            // The signed lot travels as CDATA text in the XML element, so its markup is not parsed
            // as part of the envelope.
            str = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:ser=\"http://service.nfse.integracao.ws.publica/\"><soapenv:Header/><soapenv:Body><ser:RecepcionarLoteRps><XML><![CDATA[" + str + "]]></XML></ser:RecepcionarLoteRps></soapenv:Body></soapenv:Envelope>";

            System.Xml.XmlDocument soapEnvelopeXml = new System.Xml.XmlDocument();
            soapEnvelopeXml.LoadXml(str);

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

                    // Cria memoria
                    byte[] byteArray = Encoding.UTF8.GetBytes(soapResult);
                    // The reply is parsed again from its UTF-8 bytes, and a reply that is not
                    // well-formed XML throws at Load.
                    MemoryStream stream = new MemoryStream(byteArray);

                    // Limpa o stream
                    stream.Flush();
                    // Traz o stream de volta ao inicio
                    stream.Position = 0;

                    // Carrega o XML passando o stream
                    XmlDocument ArqXML = new XmlDocument();
                    ArqXML.Load(stream);
               
                    // The result arrives escaped inside the SOAP reply. HtmlDecode turns entities
                    // back into characters, so "&lt;Numero&gt;1&lt;/Numero&gt;" becomes
                    // "<Numero>1</Numero>". It also decodes &amp; and &quot;.
                    string nova = HttpUtility.HtmlDecode(ArqXML.OuterXml);
                    // Only this exact declaration text is removed, wherever it occurs. A
                    // declaration with other attributes or quoting stays in the output.
                    nova = nova.Replace(@"<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>","");
                    System.Console.WriteLine(nova);                    
                    
                    
                    // Without "arqxml" in the path, the output path is the input path: the
                    // input is not deleted, and the copy onto itself throws.
                    string newPath = path.Replace("arqxml", "retorno");
                    if (newPath != path) File.Delete(newPath);
                    File.Copy(path, newPath);

                    // Loading the copy throws if the signed input is not well-formed XML. The
                    // cleared document is never saved; the next write replaces the file with the
                    // decoded reply.
                    XmlDocument xmlArq = new XmlDocument();
                    xmlArq.Load(newPath);
                    xmlArq.RemoveAll();
                    File.WriteAllText(newPath, nova);
                    Application.Current.Shutdown();
                }
            }
        }

        public void DownloadXML(string path, X509Certificate2 certificado)
        {
            // Uses the same SOAP action as GerarNfs but sends a GerarNfse body, and updates no
            // label.
            HttpWebRequest httpWebRequest = CreateWebRequest(PublicaGerarNfsController.SoapAction, (int)_prefeitura);
            AssinaturaDigital assinatura = new AssinaturaDigital();
            // Assinar XML
            XmlDocument xmlAssinado = assinatura.XMLAssinatura(path, "InfRps", certificado, "Rps","");

            var str = xmlAssinado.InnerXml;
            var doc = new XmlDocument();
            doc.LoadXml(str);
            doc.Save(path);

            // Inicializar Validação
            Validar val = new Validar();

                str = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:ser=\"http://service.nfse.integracao.ws.publica/\"><soapenv:Header/><soapenv:Body><ser:GerarNfse><XML><![CDATA[" + str + "]]></XML></ser:GerarNfse></soapenv:Body></soapenv:Envelope>";

                System.Xml.XmlDocument soapEnvelopeXml = new System.Xml.XmlDocument();
                soapEnvelopeXml.LoadXml(str);

                using (Stream stream = httpWebRequest.GetRequestStream())
                {

                    soapEnvelopeXml.Save(stream);
                }

                using (WebResponse webResponse = httpWebRequest.GetResponse())
                {
                    using (StreamReader rd = new StreamReader(webResponse.GetResponseStream()))
                    {
                        string soapResult = rd.ReadToEnd();

                        // Cria memoria
                        byte[] byteArray = Encoding.UTF8.GetBytes(soapResult);
                        MemoryStream stream = new MemoryStream(byteArray);

                        // Limpa o stream
                        stream.Flush();
                        // Traz o stream de volta ao inicio
                        stream.Position = 0;

                        // Carrega o XML passando o stream
                        XmlDocument ArqXML = new XmlDocument();
                        ArqXML.Load(stream);
                 
                        string nova = HttpUtility.HtmlDecode(ArqXML.OuterXml);
                        nova = nova.Replace(@"<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>", "");
                        System.Console.WriteLine(nova);

                        // The reply goes into retorno.xml in the input file's folder.
                        string newPath = Path.GetDirectoryName(path) + "\\retorno.xml";
                        // File.Delete does nothing when the file is missing, so the copy below
                        // always starts with no target file.
                        File.Delete(newPath);
                        File.Copy(path, newPath);

                        XmlDocument xmlArq = new XmlDocument();
                        xmlArq.Load(newPath);
                        xmlArq.RemoveAll();
         
                        File.WriteAllText(newPath, nova);
                        Application.Current.Shutdown();
                    }
                }
        }
    }

}
