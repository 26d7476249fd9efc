/*
 * Queries an NFS-e by its RPS. The request file is signed by AssinaturaDigital.SignXml on the
 * Prestador element, saved over the input path and validated against the schema. Only a valid file
 * is sent, as CDATA inside a ConsultarNfsePorRps SOAP envelope, and the reply is decoded and
 * written to the input path with "arqxml" replaced by "retorno". The application shuts down in
 * either case.
 */
using NFSE.Utils;
using System;
using System.IO;
using System.Net;
using System.Xml.Serialization;
using System.Xml;
using System.Windows.Controls;
using System.Windows;
using System.Security.Cryptography.X509Certificates;
using System.Web;
using System.Text;

namespace NFSE.Controllers.Publica
{
    public class PublicaNFSeConsultarController : ServerController
    {
        public static string SoapAction = "http://service.nfse.integracao.ws.publica/ConsultarNfsePorRps";

        EPrefeitura _prefeitura;
        public PublicaNFSeConsultarController(EPrefeitura prefeitura)
        {
            _prefeitura = prefeitura;
        }

        public void ConsultaRPS(string path, Label label, X509Certificate2 certificado)
        {
            label.Content = "Consulta RPS...";
          
            HttpWebRequest httpWebRequest = CreateWebRequest(PublicaNFSeConsultarController.SoapAction, (int)_prefeitura);

            AssinaturaDigital assinatura = new AssinaturaDigital();
            XmlDocument xmlAssinado = new XmlDocument();

            xmlAssinado.Load(path);
            // SignXml takes the first attribute of the first Prestador element as the reference
            // id, so the id must be that element's first attribute. A file with no Prestador
            // throws NullReferenceException.
            XmlDocument docAssinado = AssinaturaDigital.SignXml(xmlAssinado,certificado,"Prestador");

            var str = docAssinado.InnerXml;
            var doc = new XmlDocument();
            doc.LoadXml(str);
            doc.Save(path);

            Validar val = new Validar();

            // Validation reads the file just saved, so even an invalid request has already
            // replaced the input with its signed form.
            if (val.ValidarXml(path, @"http://fazenda.itajai.sc.gov.br/nfse/schema_nfse_v03.xsd"))
            {
                str = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:ser=\"http://service.nfse.integracao.ws.publica/\"><soapenv:Header/><soapenv:Body><ser:ConsultarNfsePorRps><XML><![CDATA[" + str + "]]></XML></ser:ConsultarNfsePorRps></soapenv:Body></soapenv:Envelope>";
                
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
                        MemoryStream stream = new MemoryStream(byteArray);

                        // Limpa o stream
                        stream.Flush();
                        // Traz o stream de volta ao inicio
                        stream.Position = 0;

                        // Carrega o XML passando o stream
                        XmlDocument ArqXML = new XmlDocument();
                        // A reply that is not well-formed XML throws here, before any reply file
                        // is written.
                        ArqXML.Load(stream);
 
                        // Decoding turns the escaped result back into markup, so "&lt;Nfse&gt;"
                        // becomes "<Nfse>".
                        string nova = HttpUtility.HtmlDecode(ArqXML.OuterXml);
                        nova = nova.Replace(@"<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>", "");
                        System.Console.WriteLine(nova);


                        string newPath = path.Replace("arqxml", "retorno");
                        // Without "arqxml" in the path, newPath equals path, so the delete is
                        // skipped and copying the file onto itself throws.
                        if (newPath != path) File.Delete(newPath);
                        File.Copy(path, newPath);

                        XmlDocument xmlArq = new XmlDocument();
                        xmlArq.Load(newPath);
                        xmlArq.RemoveAll();
                        
                        File.WriteAllText(newPath, nova);
                        Application.Current.Shutdown();
                    }
                }
            }
            else
            {
                // Nothing is sent for a file outside the schema; the user is told and the
                // application ends.
                MessageBox.Show("XML fora do schema");
                Application.Current.Shutdown();
            }
        }
    }

}
