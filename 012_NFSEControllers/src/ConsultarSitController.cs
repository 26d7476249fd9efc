/*
 * Polls the service for a lot's situation every three seconds until it reports situation 4, then
 * hands the same inputs to ConsultarLoteController to fetch the lot. Enviar stores the inputs in
 * fields and builds the envelope once. VerificarDados sends it, reads the reply and uses the last
 * situation kept in _lote to decide whether to start the timer, keep it running or stop. Each
 * timer tick runs VerificarDados again on the dispatcher thread, so the fields are the only state
 * carried between polls. A first reply with no situation ends the application through the "erro"
 * file.
 */
using System;
using System.Linq;
using System.IO;
using System.Windows;
using System.Net;
using System.Xml;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Security;

namespace NFSE.Controllers
{
    public class ConsultarSitController : ServerController
    {
        private DispatcherTimer _dispatcherTimer = new DispatcherTimer();
        public static string SoapAction = "http://www.sistema.com.br/Sistema.Ws.Nfse/INfseService/ConsultarSituacaoLoteRps";
        private HttpWebRequest _request;
        private Label _label;
        /// <summary>
        /// Last situation seen, 1 to 4. A value of 0 means no reply has carried a situation yet,
        /// and only then is an unrecognised reply treated as an error.
        /// </summary>
        private int _lote = 0;
        private string _xml = "";
        private string _cnpj = "";
        private string _senha = "";
        private string _path = "";
        private string _protocolo = "";
        private string _insc = "";
        /// <summary>
        /// Gets one more dot per reply, so after three replies the label reads the text with five
        /// dots.
        /// </summary>
        private string _lab = "Aguardando retorno..";
        private Stream _stream;
        private StreamReader _rd;
        private WebResponse _response;

        public void Enviar(string cnpj, string senha, string path, string protocolo, string insc, Label label)
        {
            label.Content = "Verificando situação...";
            _label = label;

            _request = CreateWebRequest(SoapAction, 0);

            _cnpj = cnpj;
            _senha = senha;
            _path = path;
            _protocolo = protocolo;
            _insc = insc;

            string saida = "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:sis=\"http://www.sistema.com.br/Sistema.Ws.Nfse\" xmlns:nfse=\"http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd\" xmlns:sis1=\"http://www.sistema.com.br/Sistema.Ws.Nfse.Cn\">\r\n   <soapenv:Header/>\r\n   <soapenv:Body>\r\n      <sis:ConsultarSituacaoLoteRps>\r\n         <!--Optional:-->\r\n         <sis:ConsultarSituacaoLoteRpsEnvio>\r\n            <!--Optional:-->\r\n            <nfse:Prestador>\r\n               <!--Optional:-->\r\n               <nfse:Cnpj>" + SecurityElement.Escape(cnpj) + "</nfse:Cnpj>\r\n               <!--Optional:-->\r\n               <nfse:InscricaoMunicipal>" + SecurityElement.Escape(insc) + "</nfse:InscricaoMunicipal>\r\n            </nfse:Prestador>\r\n            <!--Optional:-->\r\n            <nfse:Protocolo>" + SecurityElement.Escape(protocolo) + "</nfse:Protocolo>\r\n         </sis:ConsultarSituacaoLoteRpsEnvio>\r\n         <!--Optional:-->\r\n         <sis:pParam>\r\n            <!--Optional:-->\r\n            <sis1:P1>" + SecurityElement.Escape(cnpj) + "</sis1:P1>\r\n            <!--Optional:-->\r\n            <sis1:P2>" + SecurityElement.Escape(senha) + "</sis1:P2>\r\n         </sis:pParam>\r\n      </sis:ConsultarSituacaoLoteRps>\r\n   </soapenv:Body>\r\n</soapenv:Envelope>";
            _xml = saida;

            VerificarDados();
        }

        private void VerificarDados()
        {
            // A fresh request is built for each poll, since an HttpWebRequest can only be sent
            // once.
            _request = CreateWebRequest(SoapAction, 0);
            XmlDocument soapEnvelopeXml = new XmlDocument();
            soapEnvelopeXml.LoadXml(_xml);
            using (_stream)
            {
                _stream = _request.GetRequestStream();
                
                soapEnvelopeXml.Save(_stream);
            }

            _response = _request.GetResponse();
            using (_response)
            {
                _lab += ".";
                _label.Content = _lab;

                _rd = new StreamReader(_response.GetResponseStream());
                using (_rd)
                {
                    String soapResult = _rd.ReadToEnd();
                    _response.Close(); // frees the connection before the next request of the chain
                    
                    // Situation 4 is tested first, so a reply matching it is never treated as 1, 2
                    // or 3.
                    if (soapResult.Contains("4</Situacao>"))
                    {
                        _lote = 4;
                        _dispatcherTimer.Stop();
                        ConsultarLoteController lote = new ConsultarLoteController();
                        lote.ConsultarLote(_cnpj, _senha, _path, _protocolo, _insc, _label);
                    }
                    else if (soapResult.Contains("2</Situacao>") && (_lote != 2))
                    {
                        _lote = 2;
                        Delayed();
                    }
                    else if (soapResult.Contains("3</Situacao>") && (_lote != 3))
                    {
                        _lote = 3;
                        Delayed();
                    }
                    else if (soapResult.Contains("1</Situacao>") && (_lote != 1))
                    {
                        _lote = 1;
                        Delayed();
                    }
                    else if (_lote == 0)
                    {
                        // A first reply with no situation, such as a list of errors, goes to the
                        // "erro" file and ends the application, as in ConsultarLoteController.
                        Console.WriteLine(soapResult);
                        String output = _path.Replace("arqxml", "erro");
                        File.Copy(_path, output, true);
                        File.WriteAllText(output, soapResult);
                        Application.Current.Shutdown();
                    }
                }
            }

            // References are dropped so the next tick builds its request, stream and reader anew.
            _request = null;
            _response = null;
            _stream = null;
            _rd = null;
            
        }

        /// <summary>
        /// The timer keeps a single Tick handler however often the situation changes; it stops once
        /// situation 4 is seen, so the lot is fetched once.
        /// </summary>
        private void Delayed()
        {

            _dispatcherTimer.Tick -= new EventHandler(DispatcherTimerEvent);
            _dispatcherTimer.Tick += new EventHandler(DispatcherTimerEvent);
            // TimeSpan(0, 0, 0, 3) reads days, hours, minutes, seconds, giving three seconds
            // between polls.
            _dispatcherTimer.Interval = new TimeSpan(0, 0, 0, 3);
            _dispatcherTimer.Start();

        }

        /// <summary>
        /// Situations 1, 2 and 3 all poll again; a _lote of 0 does nothing.
        /// </summary>
        private void DispatcherTimerEvent(object stateInfo, EventArgs state)
        {

            if (_lote == 1)
            {
                VerificarDados();
            }
            else if (_lote == 2)
            {
                VerificarDados();
            }
            else if (_lote == 3)
            {
                VerificarDados();
            }
            else if (_lote == 4)
            {
                // stateInfo is the sender, the timer itself; it is stopped before the lot is
                // fetched so no further tick starts another poll.
                DispatcherTimer timer = (DispatcherTimer)stateInfo;
                timer.Stop();

                _label.Content = "Sucesso!";
                ConsultarLoteController lote = new ConsultarLoteController();
                lote.ConsultarLote(_cnpj, _senha, _path, _protocolo, _insc, _label);
            }

        }

    }

}
