/*
 * Submits one signed RPS as a batch to the Betha service and starts the status-polling chain.
 * RecepcionarLote signs the RPS file through AssDigRecepLote, wraps it in LoteRps with the batch
 * number, CNPJ, municipal registration and a count of 1, places that in a SOAP envelope and posts
 * it with the client certificate. A reply carrying a Protocolo hands control to
 * ConsultarSitLoteController. Any other reply is saved beside the input file, and the application
 * shuts down.
 */
using NFSE.Controllers.Betha.AssinaturaDigital;
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Windows;
using System.Windows.Controls;
using System.Xml;
using System.Security;

namespace NFSE.Controllers.Betha
{
    public class RecepcionarLoteController : ServerController
    {

        public static string SoapAction = "http://www.betha.com.br/e-nota-contribuinte-ws/EnviarLoteRpsEnvio";

        /// <summary>
        /// lote becomes both the LoteRps Id and NumeroLote.
        /// </summary>
        public void RecepcionarLote(string path, Label label, X509Certificate2 certificado, string cnpj, string insc, string lote)
        {
            label.Content = "Recepcionando lote RPS...";

            HttpWebRequest request = CreateWebRequest(Betha.RecepcionarLoteController.SoapAction, 2);//apenas a getRequest da assinatura e url
            // The certificate serves as the HTTPS client certificate as well as the signing
            // certificate.
            request.ClientCertificates.Add((X509Certificate)certificado);
            XmlDocument soapEnvelopeXml = new XmlDocument();
            soapEnvelopeXml.Load(path);
            AssDigRecepLote ass = new AssDigRecepLote();
            // The result is dereferenced right away, so a null from the signer throws before
            // anything is sent.
            XmlDocument finalxml = ass.AplicaAssinatura(soapEnvelopeXml, "", "InfRps", certificado, "Rps");
            string xml = finalxml.InnerXml;
            // Drops the XML declaration, matched only in this exact spelling, because a
            // declaration cannot appear inside ListaRps.
            xml = finalxml.InnerXml.Replace("<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"no\"?>", string.Empty);
            // QuantidadeRps is fixed at 1 because exactly one RPS goes into ListaRps. The escaped
            // values cannot add markup to the batch.
            xml = "<e:EnviarLoteRpsEnvio xmlns:e=\"http://www.betha.com.br/e-nota-contribuinte-ws\"><LoteRps  Id='" + SecurityElement.Escape(lote) + "'><NumeroLote>" + SecurityElement.Escape(lote) + "</NumeroLote><Cnpj>" + SecurityElement.Escape(cnpj) + "</Cnpj><InscricaoMunicipal>" + SecurityElement.Escape(insc) + "</InscricaoMunicipal><QuantidadeRps>1</QuantidadeRps><ListaRps>" + xml + "</ListaRps></LoteRps></e:EnviarLoteRpsEnvio>";
            XmlDocument doc = new XmlDocument();
            // Parsing makes a malformed batch throw here, before the request stream is opened.
            doc.LoadXml(xml);
            finalxml = ass.XMLAssinatura(doc.InnerXml, "LoteRps", certificado, "e:EnviarLoteRpsEnvio");
            xml = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:e=\"http://www.betha.com.br/e-nota-contribuinte-ws\" xmlns:xd=\"http://www.w3.org/2000/09/xmldsig#\"><soapenv:Header/><soapenv:Body>" + xml + "</soapenv:Body></soapenv:Envelope>";
            soapEnvelopeXml = new XmlDocument();
            soapEnvelopeXml.LoadXml(xml);

            using (Stream stream = request.GetRequestStream())
            {
                soapEnvelopeXml.Save(stream);
            }

            // get the response from the completed web request.
            using (WebResponse response = request.GetResponse())
            {
                label.Content = "Aguardando retorno...";
                using (StreamReader rd = new StreamReader(response.GetResponseStream()))
                {
                    string result = rd.ReadToEnd();
                    response.Close(); // frees the connection before the next request of the chain
                    XmlDocument soapResultDoc = new XmlDocument();
                    // A null XmlResolver stops LoadXml from fetching external DTDs or entities
                    // that the reply refers to.
                    soapResultDoc.XmlResolver = null;

                    soapResultDoc.LoadXml(result);
                    // Cnpj and InscricaoMunicipal are looked up in the request just sent, not in
                    // the reply, so only Protocolo depends on the service's answer.
                    XmlNode cnpjNode = soapEnvelopeXml.GetElementsByTagName("Cnpj").Item(0) as XmlNode;
                    XmlNode cnpjProt = soapResultDoc.GetElementsByTagName("Protocolo").Item(0) as XmlNode;
                    XmlNode inscs = soapEnvelopeXml.GetElementsByTagName("InscricaoMunicipal").Item(0) as XmlNode;
                    if (cnpjNode != null && cnpjProt != null && inscs != null)
                    {

                        string protocolo = cnpjProt.InnerText;
                        ConsultarSitLoteController lote1 = new ConsultarSitLoteController();


                        // The method's own cnpj and insc arguments are passed on, together with
                        // the text of the first Protocolo element in the reply.
                        lote1.ConsultarLote(cnpj, path, protocolo, insc, certificado, label);
                    }
                    else
                    {
                        // Only &lt; and &gt; are turned back, so escaped inner XML in the reply is
                        // saved as markup; &amp; and &quot; stay encoded.
                        result = result.Replace("&lt;", "<");
                        result = result.Replace("&gt;", ">");
                        Console.WriteLine(result);
                        // The reply file is the input path with "arqxml" replaced by "retorno";
                        // any earlier file there is deleted before the copy.
                        string newPath = path.Replace("arqxml", "retorno");
                        if (newPath != path) File.Delete(newPath);
                        File.Copy(path, newPath);
                        // doc is reused here only to parse and clear the copied input, and the
                        // reply text then overwrites the file.
                        doc = new XmlDocument();
                        doc.Load(newPath);
                        doc.RemoveAll();
                        File.WriteAllText(newPath, result);
                        // Shutdown ends the run when the submission reply carries no protocol.
                        Application.Current.Shutdown();
                    }
                }
            }
        }
    }
}
