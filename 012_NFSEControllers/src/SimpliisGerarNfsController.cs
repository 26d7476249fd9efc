/*
 * Signs an RPS file with the given certificate, saves the signed XML over the input file and posts
 * it as the GerarNfse request body. Whatever the service answers is written to the input path with
 * "arqxml" replaced by "retorno", and the application closes.
 */
using System;
using System.IO;
using System.Windows;
using System.Net;
using System.Xml;
using System.Windows.Controls;
using NFSE.Controllers.Publica;
using System.Security.Cryptography.X509Certificates;
using NFSE.Servicos;

namespace NFSE.Controllers
{
    public class SimpliisGerarNfsController : ServerController
    {
        public static string SoapAction = "http://www.sistema.com.br/Sistema.Ws.Nfse/INfseService/GerarNfse";

        public void GerarNfs(string path, Label label, X509Certificate2 certificado) {
            label.Content = "Gerando NFS...";
            HttpWebRequest request = CreateWebRequest(SoapAction, 0);

            AssinaturaDigital assinatura = new AssinaturaDigital();

            XmlDocument xmlassinado = assinatura.XMLAssinatura(path, "nfse:InfDeclaracaoPrestacaoServico", certificado,
                                           "nfse:Rps", "xd");

            string data = xmlassinado.InnerXml;
            XmlDocument xmlassinado2 = new XmlDocument();
            xmlassinado2.LoadXml(data);

            // The input file is overwritten with the signed version before sending, so it stays
            // signed even if the request fails.
            xmlassinado2.Save(path);

            using (Stream stream = request.GetRequestStream())
            {
                xmlassinado2.Save(stream);
            }

            using (WebResponse response = request.GetResponse())
            {
                label.Content = "Aguardando retorno...";

                using (StreamReader rd = new StreamReader(response.GetResponseStream()))
                {
                    String soapResult = rd.ReadToEnd();
                    Console.WriteLine(soapResult);

                    String output = path.Replace("arqxml", "retorno");
                    // File.Copy here has no overwrite flag and throws when the target exists, so
                    // an earlier reply is deleted first. The check keeps the input itself from
                    // being deleted when its path has no "arqxml".
                    if (output != path) File.Delete(output);
                    File.Copy(path, output);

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
