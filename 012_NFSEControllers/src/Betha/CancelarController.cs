/*
 * Sends a cancellation request to the Betha web service and saves the reply beside the request
 * file. Cancelar passes the request file to AssDigRecepLote.XMLAssinatura and wraps the returned
 * XML in the header/data message, the CancelarNfse operation and a SOAP envelope. It then posts
 * the envelope with the client certificate and writes the raw response to the input path with
 * "arqxml" replaced by "retorno". Both reply branches then shut the WPF application down, so this
 * is the last step of a run.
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

namespace NFSE.Controllers.Betha
{
    public class CancelarController : ServerController
    {

        public static string SoapAction = "http://e-gov.betha.com.br/e-nota-contribuinte-ws/cancelarNfse?wsdl";

        public void Cancelar(string path, Label label, X509Certificate2 certificado)
        {
            label.Content = "Cancelamento RPS...";
            HttpWebRequest request = CreateWebRequest(Betha.CancelarController.SoapAction, 5);//apenas a getRequest da assinatura e url
            // The certificate is attached to the HTTPS request for client authentication,
            // separately from its use in the XML signature.
            request.ClientCertificates.Add((X509Certificate)certificado);
            XmlDocument soapEnvelopeXml = new XmlDocument();
            soapEnvelopeXml.Load(path);
            AssDigRecepLote ass = new AssDigRecepLote();
            // The signer receives the path, InfPedidoCancelamento and Pedido. A null result makes
            // the next line throw before anything is sent.
            XmlDocument finalxml = ass.XMLAssinatura(path, "InfPedidoCancelamento", certificado, "Pedido");
            label.Content = "Assinou XML";
            string xml = finalxml.InnerXml;
            // The header gives version 2.02 both as an attribute and in versaoDados. The signed
            // XML goes unescaped inside nfseDadosMsg.
            xml = "<nfseCabecMsg><cabecalho xmlns=\"http://www.betha.com.br/e-nota-contribuinte-ws\" versao=\"2.02\"><versaoDados>2.02</versaoDados></cabecalho></nfseCabecMsg><nfseDadosMsg>"+xml+"</nfseDadosMsg>";
            xml = "<e:CancelarNfse xmlns:e=\"http://www.betha.com.br/e-nota-contribuinte-ws\">" +xml+ "</e:CancelarNfse>";
            xml = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:e=\"http://www.betha.com.br/e-nota-contribuinte-ws\" xmlns:xd=\"http://www.w3.org/2000/09/xmldsig#\"><soapenv:Header/><soapenv:Body>" + xml + "</soapenv:Body></soapenv:Envelope>";
            soapEnvelopeXml = new XmlDocument();
            // Reparsing the assembled string makes malformed markup throw here, before the request
            // stream is opened.
            soapEnvelopeXml.LoadXml(xml);
            label.Content = "Carregou XML";
            // The body must be written before GetResponse, which completes the request and waits
            // for the reply.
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

                    // Both branches save the reply and shut down in the same way, so a
                    // confirmation and any other answer end identically.
                    if (result.Contains("InfConfirmacaoCancelamento"))
                    {
                        Console.WriteLine(result);
                        string newPath = path.Replace("arqxml", "retorno");
                        // File.Copy refuses an existing target, so any earlier reply is removed
                        // first; deleting a missing file does not throw. Without "arqxml" the
                        // input is not deleted, and the copy onto itself throws.
                        if (newPath != path) File.Delete(newPath);
                        File.Copy(path, newPath);
                        // The copy is parsed and cleared only in memory, and WriteAllText then
                        // replaces the file's content with the raw reply. The parse throws if the
                        // input file is not XML.
                        XmlDocument doc = new XmlDocument();
                        doc.Load(newPath);
                        doc.RemoveAll();
                        File.WriteAllText(newPath, result);
                        // Shutdown ends the WPF application once the reply is on disk.
                        Application.Current.Shutdown();
                    }
                    else
                    {
                        Console.WriteLine(result);
                        string newPath = path.Replace("arqxml", "retorno");
                        if (newPath != path) File.Delete(newPath);
                        File.Copy(path, newPath);
                        XmlDocument doc = new XmlDocument();
                        doc.Load(newPath);
                        doc.RemoveAll();
                        File.WriteAllText(newPath, result);
                        Application.Current.Shutdown();
                    }
                }
            }
        }
    }
}
