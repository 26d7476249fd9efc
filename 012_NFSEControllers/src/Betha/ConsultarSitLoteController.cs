/*
 * Polls the Betha service for the processing status of a submitted RPS batch by its protocol
 * number. ConsultarLote posts a SOAP request built from the CNPJ, municipal registration and
 * protocol, then branches on the reply. Situacao 4 hands off to ConsultarLoteController. Situacao
 * 1, 2 or 3, or error code E92, schedules the same query again after three seconds. Any other
 * reply is saved next to the input file, and the application shuts down.
 */
using NFSE.Controllers;
using NFSE.Controllers.Betha.AssinaturaDigital;
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Xml;
using System.Security;

namespace NFSE.Controllers.Betha
{
    public class ConsultarSitLoteController : ServerController
    {

        public static string SoapAction = "http://www.betha.com.br/e-nota-contribuinte-ws/ConsultarSituacaoLoteRpsEnvio";


        /// <summary>
        /// path is read only when a reply is saved; otherwise it is passed unchanged to the next
        /// query.
        /// </summary>
        public void ConsultarLote(string cnpj, string path, string protocolo, string insc, X509Certificate2 certificado, Label label)
        {
            label.Content = "Consultando lote...";
            HttpWebRequest request = CreateWebRequest(Betha.ConsultarSitLoteController.SoapAction, 3);//apenas a getRequest da assinatura e url
            // SecurityElement.Escape encodes &, <, >, quotes and apostrophes in the three values,
            // so they cannot add markup to the request.
            string xml = "<e:ConsultarSituacaoLoteRpsEnvio xmlns:e=\"http://www.betha.com.br/e-nota-contribuinte-ws\"><!--Optional:--><Prestador>       <Cnpj>" + SecurityElement.Escape(cnpj) + "</Cnpj><!--Optional:--><InscricaoMunicipal>" + SecurityElement.Escape(insc) + "</InscricaoMunicipal></Prestador><!--Optional:--><Protocolo>" + SecurityElement.Escape(protocolo) + "</Protocolo></e:ConsultarSituacaoLoteRpsEnvio>";
            xml = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:e=\"http://www.betha.com.br/e-nota-contribuinte-ws\"><soapenv:Header/><soapenv:Body>" + xml + "</soapenv:Body></soapenv:Envelope>";
            XmlDocument soapEnvelopeXml = new XmlDocument();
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
                    // Status is read by plain substring match on the raw reply, so the tag must
                    // appear exactly as written, with no whitespace or namespace prefix.
                    if (result.Contains("<Situacao>4</Situacao>"))
                    {
                        ConsultarLoteController lote = new ConsultarLoteController();
                        lote.ConsultarLote(cnpj, path, protocolo, insc, certificado, label);
                    }else if(result.Contains("<Situacao>2</Situacao>") || result.Contains("<Situacao>1</Situacao>") || result.Contains("<Situacao>3</Situacao>") || result.Contains("<Codigo>E92</Codigo>"))
                    {
                        // Asks again three seconds later, from the window's dispatcher, so the
                        // window keeps responding and each retry starts on a fresh stack.
                        DispatcherTimer espera = new DispatcherTimer { Interval = new TimeSpan(0, 0, 0, 3) };
                        // The timer stops itself before querying again, so each tick issues
                        // exactly one query, and every round creates a new timer.
                        espera.Tick += (s, e) => { espera.Stop(); ConsultarLote(cnpj, path, protocolo, insc, certificado, label); };
                        espera.Start();
                    }
                    else
                    {
                        Console.WriteLine(result);
                        // The reply file name is the input path with "arqxml" replaced by
                        // "retorno", for example arqxml\lote.xml becomes retorno\lote.xml.
                        string newPath = path.Replace("arqxml", "retorno");
                        if (newPath != path) File.Delete(newPath);
                        File.Copy(path, newPath);
                        XmlDocument doc = new XmlDocument();
                        // The copy is only parsed and cleared in memory; the next line overwrites
                        // the file with the raw reply.
                        doc.Load(newPath);
                        doc.RemoveAll();
                        File.WriteAllText(newPath, result);
                        // Shutdown ends the run once a final, unrecognized reply has been saved.
                        Application.Current.Shutdown();
                    }


                }
            }
        }
    }
}
