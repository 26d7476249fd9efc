/*
 * Queries an RPS lot without any schema check. The request file is loaded, signed by the static
 * AssinaturaDigital.SignXml using the Prestador element's first attribute as the reference id, and
 * saved back over the input path. It is then sent as CDATA inside a ConsultarLoteRps SOAP
 * envelope. The reply is decoded to plain markup and written to the input path with "arqxml"
 * replaced by "retorno", and the application shuts down.
 */
using System;
using NFSE.Utils;
using System.IO;
using System.Net;
using System.Xml;
using System.Text;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Security.Cryptography.X509Certificates;

namespace NFSE.Controllers.Publica
{
    /// <summary>
    /// Sends the ConsultarLoteRps body under its own SOAP action.
    /// </summary>
    public class PublicaNFSeConsultaTokenController : ServerController
    {
        public static string SoapAction = "http://service.nfse.integracao.ws.publica/ConsultarLoteRps";

        EPrefeitura _prefeitura;
        public PublicaNFSeConsultaTokenController(EPrefeitura prefeitura)
        {
            _prefeitura = prefeitura;
        }

        public void ConsultaLoteRPS(string path, Label label, X509Certificate2 certificado)
        {
            label.Content = "Consulta Token RPS...";

            HttpWebRequest httpWebRequest = CreateWebRequest(PublicaNFSeConsultaTokenController.SoapAction, (int)_prefeitura);

            AssinaturaDigital assinatura = new AssinaturaDigital();
            XmlDocument xmlAssinado = new XmlDocument();

            xmlAssinado.Load(path);
            // SignXml appends the signature as the last child of the root and returns the same
            // document it was given, so xmlAssinado and docAssinado are one object.
            XmlDocument docAssinado = AssinaturaDigital.SignXml(xmlAssinado, certificado, "Prestador");

            var str = docAssinado.InnerXml;
            // The signed text is saved over the input before sending, so the file keeps the
            // signature even if the request fails.
            var doc = new XmlDocument();
            doc.LoadXml(str);
            doc.Save(path);

            Validar val = new Validar();

            str = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:ser=\"http://service.nfse.integracao.ws.publica/\"><soapenv:Header/><soapenv:Body><ser:ConsultarLoteRps><XML><![CDATA[" + str + "]]></XML></ser:ConsultarLoteRps></soapenv:Body></soapenv:Envelope>";

            System.Xml.XmlDocument soapEnvelopeXml = new System.Xml.XmlDocument();
            soapEnvelopeXml.LoadXml(str);

            using (Stream stream = httpWebRequest.GetRequestStream())
            {

                soapEnvelopeXml.Save(stream);
            }

            using (WebResponse webResponse = httpWebRequest.GetResponse())
            {
                // The label changes only after GetResponse returns, so it shows the first message
                // during the wait.
                label.Content = "Aguardando retorno...";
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

                    // HtmlDecode turns the escaped result back into markup, so "&lt;Protocolo&gt;"
                    // becomes "<Protocolo>". The exact XML declaration is then stripped.
                    string nova = HttpUtility.HtmlDecode(ArqXML.OuterXml);
                    nova = nova.Replace(@"<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>","");
                    
                    System.Console.WriteLine(nova);

                    // Every "arqxml" in the path is replaced. If the path has none, the output
                    // path equals the input path: the input is not deleted, and the copy onto
                    // itself throws.
                    string newPath = path.Replace("arqxml", "retorno");
                    if (newPath != path) File.Delete(newPath);
                    File.Copy(path, newPath);

                    // Loading the copy throws if the saved input is not well-formed. The cleared
                    // document stays in memory, and the next write replaces the file with the
                    // reply.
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
