/*
 * Cancels an NFS-e. The request file is signed on InfPedidoCancelamento, with the signature placed
 * in Pedido, and saved back over the input path. It is then checked against the schema and sent as
 * CDATA text inside a CancelarNfse SOAP envelope, to the endpoint that the inherited
 * CreateWebRequest picks from the constructor's EPrefeitura value. The reply is written under the
 * "retorno" path and the application shuts down. CancelarNFSe sends the file through
 * ServicesClient instead.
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
using NFSE.PublicServices;

namespace NFSE.Controllers.Publica
{
    public class PublicaCancelarController : ServerController
    {
        public static string SoapAction = "http://service.nfse.integracao.ws.publica/CancelarNfse";

        EPrefeitura _prefeitura;
        public PublicaCancelarController(EPrefeitura prefeitura)
        {
            _prefeitura = prefeitura;
        }

        public void Cancelar(string path, Label label, X509Certificate2 certificado)
        {
            label.Content = "Cancelando NFS...";
            HttpWebRequest httpWebRequest = CreateWebRequest(PublicaCancelarController.SoapAction, (int)_prefeitura);
            AssinaturaDigital assinatura = new AssinaturaDigital();

            // XMLAssinatura returns null when signing fails, so a failure surfaces as a
            // NullReferenceException on the next line. An empty prefix leaves the signature
            // elements unprefixed.
            XmlDocument xmlAssinado = assinatura.XMLAssinatura(path, "InfPedidoCancelamento", certificado, "Pedido", "");

            var str = xmlAssinado.InnerXml;
            // The signed text is saved over the input before validation because ValidarXml reads
            // the file at path.
            var doc = new XmlDocument();
            doc.LoadXml(str);
            doc.Save(path);

            Validar val = new Validar();

            if (val.ValidarXml(path, @"http://fazenda.itajai.sc.gov.br/nfse/schema_nfse_v03.xsd"))
            {
                // CDATA keeps the signed XML as text inside the XML element, so its markup and
                // signature are not parsed as part of the envelope.
                str = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:ser=\"http://service.nfse.integracao.ws.publica/\"><soapenv:Header/><soapenv:Body><ser:CancelarNfse><XML><![CDATA[" + str + "]]></XML></ser:CancelarNfse></soapenv:Body></soapenv:Envelope>";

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
                        // Only &lt; and &gt; are unescaped here; other entities such as &amp; stay
                        // as they are.
                        soapResult = soapResult.Replace("&lt;", "<");
                        soapResult = soapResult.Replace("&gt;", ">");
                        System.Console.WriteLine(soapResult);

                        // Without "arqxml" in the path, the output path equals the input path: the
                        // input is not deleted, and the copy onto itself throws.
                        string newPath = path.Replace("arqxml", "retorno");
                        if (newPath != path) File.Delete(newPath);
                        File.Copy(path, newPath);

                        // Loading the copy throws if it is not well-formed XML. Clearing it
                        // affects only memory, and the next write replaces the file with the
                        // reply.
                        XmlDocument xmlArq = new XmlDocument();
                        xmlArq.Load(newPath);
                        xmlArq.RemoveAll();

                        File.WriteAllText(newPath, soapResult);
                        Application.Current.Shutdown();
                    }
                }
            }
            else
            {
                // On a schema failure nothing is sent, but the signed version has already replaced
                // the input file.
                MessageBox.Show("XML fora do schema");
                Application.Current.Shutdown();
            }
        }
        public void CancelarNFSe(string path, Label label, X509Certificate2 certificado)
        {
            // Sends the cancel message the file holds, signed already, and writes the reply beside it,
            // as Cancelar does.
            ServicesClient client = new ServicesClient();
            // WriteAllText creates or overwrites the reply file. Without "arqxml" in the path, the
            // reply replaces the input file itself.
            File.WriteAllText(path.Replace("arqxml", "retorno"), client.CancelarNfse(File.ReadAllText(path)));
            Application.Current.Shutdown();
        }

    }

}
