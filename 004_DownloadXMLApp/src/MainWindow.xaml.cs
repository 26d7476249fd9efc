/*
 * Runs one command chosen by the command-line arguments and then closes the window. With
 * arguments, the constructor opens the database named by the first argument, builds the company,
 * log controller and certificate from it, and dispatches on the second argument: certificate
 * selection, event pull by CNPJ or by NSU, acknowledgement, XML download, confirmation, or "not
 * performed". Errors in the event-pull and acknowledgement branches are logged, or shown in a
 * message box when they are an AlertaException and the third argument is EXIBIRMENSAGEM. Without
 * arguments the window stays open and only its input handlers act.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Threading;
using WebServiceNFe;
using WebServiceNFe.Dominio;
using WebServiceNFe.Repositorio;
using WebServiceNFe.Dominio.Enum;
using WebServiceNFe.Servicos;
using WebServiceNFe.Compartilhado;
using WebServiceNFe.Dominio.Eventos;

namespace DownloadXMLApp
{
    public partial class MainWindow : Window
    {
        /// <summary>
        /// These are assigned only when arguments are present, and every dispatched operation
        /// shares the same database, company and certificate.
        /// </summary>
        readonly Banco _bancoDeDados;
        readonly Empresa _empresa;
        readonly X509Certificate2 _certificadoDigital;
        /// <summary>
        /// This is null unless the constructor reaches the non-CERTIFICADO branch, and
        /// SincronizaNFe and both DownloadXML methods call through it.
        /// </summary>
        nfeDownloadNF _download;

        public MainWindow()
        {
            InitializeComponent();
            // This decides whether an AlertaException goes to a message box or to the log. The
            // third argument must match EXIBIRMENSAGEM exactly in case, while the operation name
            // is upper-cased before it is compared.
            bool lExibirMensagem = false;
            if (App.mArgs.Length > 0)
            {
                _bancoDeDados = new Banco(App.mArgs[0]);
                _empresa = new Empresa(_bancoDeDados);
                JRLogController jrLogController = new JRLogController(_empresa);
                // Because of ToUpper, "certificado" and "Certificado" both select this branch.
                if (App.mArgs[1].ToString().ToUpper() == "CERTIFICADO")
                {
                    CertificadoDigital cert = new CertificadoDigital(_empresa);
                    cert.SelecionarNovoCertificado();
                    this.Close();
                }
                else 
                {
                    // The selected certificate and the production environment are passed both to
                    // the download service and to every event service below.
                    _certificadoDigital = new CertificadoDigital(_empresa).Selecionar();
                    _download = new nfeDownloadNF(EAmiente.Producao, 91, _bancoDeDados, _empresa, _certificadoDigital);

                    if (App.mArgs[1].ToString().ToUpper() == "MANIFESTO")
                    {
                        try
                        {
                            DistDFeIntServices distDFeIntServices = new DistDFeIntServices(_bancoDeDados, _empresa, _certificadoDigital, EAmiente.Producao);                        
                            if (App.mArgs.Length > 2)
                                if (App.mArgs[2].ToString() == "EXIBIRMENSAGEM")
                                    lExibirMensagem = true;
                            
                            distDFeIntServices.PuxarEventosVinculadosAoCNPJ();
                        }
                        catch (AlertaException ex)
                        {
                            // AlertaException is caught ahead of the general handler so that it
                            // alone can reach the user. Any other exception is always logged.
                            if (lExibirMensagem)
                                MessageBox.Show(ex.Message, "Atenção!", MessageBoxButton.OK, MessageBoxImage.Warning);
                            else
                                jrLogController.EnviarErro(ex.Message);
                        }
                        catch (Exception ex)
                        {
                            jrLogController.EnviarErro(ex.Message);
                        }
                    }
                    else if (App.mArgs[1].ToString().ToUpper() == "CIENCIA")
                    {
                        try
                        {
                            // A key given as the third argument acknowledges only that note.
                            // Without one, every note the repository lists as lacking
                            // acknowledgement is processed.
                            if (App.mArgs.Length > 2)
                                RealizaCienciaEmNotaSemEvento(App.mArgs[2]);
                            else
                                RealizaCienciaEmNotasSemEvento();
                        }
                        catch (Exception ex)
                        {
                            jrLogController.EnviarErro(ex.Message);
                        }
                    }
                    else if (App.mArgs[1].ToString().ToUpper() == "DOWNLOADXML")
                    {
                        if (App.mArgs.Length > 2)
                            DownloadXML(App.mArgs[2].ToString());
                        else
                            DownloadXML_Pendentes();
                    }
                    else if (App.mArgs[1].ToString().ToUpper() == "CONFIRMACAO")
                        _download.ConfirmaOperacao(App.mArgs[2].ToString());
                    else if (App.mArgs[1].ToString().ToUpper() == "NAOREALIZADO")
                        _download.OperacaoNaoRealizada(App.mArgs[2].ToString(), App.mArgs[3].ToString());
                    else if (App.mArgs[1].ToString().ToUpper() == "PUXARPORNSU")
                    {
                        try
                        {
                            DistDFeIntServices distDFeIntServices = new DistDFeIntServices(_bancoDeDados, _empresa, _certificadoDigital, EAmiente.Producao);
                            if (App.mArgs.Length > 2)
                                if (App.mArgs[2].ToString() == "EXIBIRMENSAGEM")
                                    lExibirMensagem = true;

                            // This branch works like MANIFESTO, but it pulls events by NSU
                            // instead.
                            distDFeIntServices.PuxarEventosVinculadosAoCNPJPorNSU();
                        }
                        catch (AlertaException ex)
                        {
                            if (lExibirMensagem)
                                MessageBox.Show(ex.Message, "Atenção!", MessageBoxButton.OK, MessageBoxImage.Warning);
                            else
                                jrLogController.EnviarErro(ex.Message);
                        }
                        catch (Exception ex)
                        {
                            jrLogController.EnviarErro(ex.Message);
                        }
                    }
                    else
                    {
                        MessageBox.Show("Opção inválida", "Atenção!!", MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                }
                // The window closes after the dispatched branch completes.
                this.Close();
            }
        }

        private void Chave_GotFocus(object sender, RoutedEventArgs e)
        {
            // Selecting the whole text on focus lets a pasted key replace the previous one.
            Chave.SelectionStart = 0;
            Chave.SelectionLength = Chave.Text.Length;
        }

        private void Baixar_Click(object sender, RoutedEventArgs e)
        {
        }

        private void Chave_TextChanged(object sender, TextChangedEventArgs e)
        {
            // The count is updated only for non-empty text, so clearing the field leaves the last
            // count on screen.
            if (Chave.Text.Length > 0)
            {
                TamanhoChave.Content = "Quantidade de caracteres : " + Chave.Text.Length.ToString();
            }
        }

        public void SincronizaNFe()
        {
            // The service reports failure through _Erro rather than by throwing, so any non-null
            // error text is rethrown here as an Exception.
            _download.ConsultaDocumentos(0);
            if (_download._Erro != null)
                throw new Exception(_download._Erro);
        }

        public void RealizaCienciaEmNotasSemEvento()
        {
            List<NotaFiscalEletronica> lstNotas = new ManifestoNFeRepositorio(_bancoDeDados, _empresa).ListaDeNotasSemCienciaDeOperacao();
            foreach (NotaFiscalEletronica nota in lstNotas)
            {
                // Each key goes through the single-key method, which builds a fresh event service
                // for that key.
                RealizaCienciaEmNotaSemEvento(nota.Chave);
            }
        }

        public void RealizaCienciaEmNotaSemEvento(string chave)
        {
            // The event service wraps a CienciaDaOperacao event, and EventoOPeracao receives an
            // empty string as its second argument.
            EventoServicos eventoServicos = new EventoServicos(new CienciaDaOperacao(_empresa, _certificadoDigital, EAmiente.Producao, _bancoDeDados), _bancoDeDados);
            eventoServicos.EventoOPeracao(chave, "");
        }

        public void DownloadXML(string pChave)
        {
            // Only Chave is set on the note passed to BaixarChave.
            _download.BaixarChave(new NotaFiscalEletronica() { Chave = pChave });
        }

        public void DownloadXML_Pendentes()
        {
            _download.DownloadXMLPendentes();
        }

        private string FormataCNPJ(string cnpj)
        {
            // The literal placeholder is returned unchanged. Any other input must parse as an
            // Int64. For example, "01234567000189" becomes 1234567000189, and the zero-padded
            // pattern restores the leading digit to give "01.234.567/0001-89".
            if (cnpj != "00.000.000/0000-00")
            {
                return string.Format(@"{0:00\.000\.000\/0000\-00}", Convert.ToInt64(cnpj));
            }
            else return cnpj;
        }

        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                // Enter is turned into a synthesized Tab KeyDown and sent through the input
                // manager, so focus moves to the next control the same way Tab would move it.
                KeyEventArgs argsTabArgs = new KeyEventArgs(Keyboard.PrimaryDevice, Keyboard.PrimaryDevice.ActiveSource,
                       0, Key.Tab) { RoutedEvent = Keyboard.KeyDownEvent };
                InputManager.Current.ProcessInput(argsTabArgs);
            }
        }
    }
}
