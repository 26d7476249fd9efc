/*
 * Shows a download engine's progress in a WPF window. Loading starts the engine on a background
 * thread, then a second background loop polls it every 100 ms and pushes its overall and detailed
 * stages onto two progress bars and a log on the UI thread. When the engine reports it has
 * finished, or an error occurs, the window closes. On closing, it may launch a program at a fixed
 * path. A button toggles an animation that grows or shrinks the window.
 */
using JR_Download_WPF.Aplicacao;
using JR_Download_WPF.Dominio;
using ZenriTra.v2.progressbar;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using System;
using System.ComponentModel;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using Compartilhado.Servicos;
using Compartilhado.Util;

namespace JR_Download_WPF
{

    public partial class MainWindow : Window
    {
        private MotorDownloadJR _motor;
        private string _ultimoEvento;
        private bool _revelado;

        public MainWindow()
        {
            InitializeComponent();
        }

        private void Formulario_Loaded(object sender, RoutedEventArgs e)
        {
            // The work runs off the UI thread, so the window can render while the engine is
            // created and updated.
            Task.Run(() => CarregarTela());
            Title += Assembly.GetEntryAssembly().GetName().Version.ToString();
        }

        private void CarregarTela()
        {
            try
            {
                // The engine receives this window. Polling starts only after Atualizar returns, so
                // _motor is always set before the loop reads it.
                _motor = new MotorDownloadJR(this);
                _motor.Atualizar();
                Task.Run(() => VerificaStatusProgressBar());
            }
            catch (Exception ex)
            {
                CompartilhadoUtilTratarErros.TratarErro(ex);
                Fechar();
            }
        }

        private void Fechar()
        {
            // Callers run on background threads, so Close must be marshalled to the dispatcher.
            // Wait blocks the caller until the close has run.
            Dispatcher.BeginInvoke(new Action(() =>
            {
                Close();
            })).Wait();
        }
        private void VerificaStatusProgressBar()
        {
            try
            {
                // A do-while loop always refreshes the screen at least once before checking
                // whether installation has finished.
                do
                {
                    Thread.Sleep(100);
                    // Each refresh waits for the UI thread, so updates never pile up in the
                    // dispatcher queue.
                    Dispatcher.BeginInvoke(new Action(() =>
                    {
                        AtualizarTela();
                    })).Wait();
                } while (!_motor.ObterSeInstalacaoFoiFinalizada());
            }
            catch (Exception ex)
            {
                CompartilhadoUtilTratarErros.TratarErro(ex);
            }
            finally
            {
                // The window closes whether the loop ends normally or by an exception.
                Fechar();
            }
        }

        private void AtualizarTela()
        {
            try
            {
                EtapaUtilitario etapaGeral = _motor.ObterEtapaAtual();
                EtapaUtilitario etapaDetalhada = _motor.ObterEtapaAtualDetalhada();

                AtualizarDadosProgressBarGeral(etapaGeral.Descricao, etapaGeral.Porcentagem);
                DefinirProgressoDaProgressBarDetalhada(etapaDetalhada.Descricao, etapaDetalhada.Porcentagem);
                AdicionarEventoLog(etapaDetalhada.Descricao);
            }
            catch (Exception ex)
            {
                CompartilhadoUtilTratarErros.TratarErro(ex);
            }
        }

        private void AtualizarDadosProgressBarGeral(string descricao, double valor)
        {
            tbDescricaoGeral.Text = descricao;
            ProgressBarGeral.Value = valor;
            // The Tag holds the percentage as text, for example 42.5 becomes "42.5%".
            ProgressBarGeral.Tag = $"{valor}%";
        }

        private void DefinirProgressoDaProgressBarDetalhada(string descricao, double valor)
        {
            tbDescricaoDetalhada.Text = descricao;
            ProgressBarDetalhada.Value = valor;
            ProgressBarDetalhada.Tag = $"{valor}%";
        }

        private void AdicionarEventoLog(string descricao)
        {
            // Polling repeats the same stage every 100 ms. Only a change in description adds an
            // entry, and the newest entry is placed at the top.
            if (descricao != _ultimoEvento)
            {
                _ultimoEvento = descricao;

                Log.Items.Insert(0, new EventoLog(descricao));
            }
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            var storyboardWindow = new Storyboard();

            storyboardWindow.Children.Add(ObterAnimacaoBotaoWindow());

            storyboardWindow.Begin(Formulario);

            var rotacao = btRevelar.RenderTransform;

            rotacao.BeginAnimation(RotateTransform.AngleProperty, ObterAnimacaoBotao());

            // The flag flips after both animations are built. When the flag starts false, the
            // window grows to 420 and the button rotates to 180. The next click returns them to
            // 350 and 0.
            _revelado = !_revelado;
        }

        private DoubleAnimation ObterAnimacaoBotao()
        {
            var angleBounceAnimation = new DoubleAnimation
            {
                Duration = new Duration(TimeSpan.FromMilliseconds(500)),
                To = _revelado ? 0 : 180
            };

            Storyboard.SetTargetName(angleBounceAnimation, "btRevelar");

            return angleBounceAnimation;
        }

        private DoubleAnimation ObterAnimacaoBotaoWindow()
        {
            var heightAnimation = new DoubleAnimation()
            {
                Duration = new Duration(TimeSpan.FromMilliseconds(500)),
                From = ActualHeight,
                DecelerationRatio = 0.5,
                AccelerationRatio = 0.5,
                To = _revelado ? 350 : 420
            };

            Storyboard.SetTargetName(heightAnimation, "Formulario");
            Storyboard.SetTargetProperty(heightAnimation, new PropertyPath(FrameworkElement.HeightProperty));

            return heightAnimation;
        }

        private void Formulario_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            var caminhoAtualizador = @"C:\JRPDV\JRPainel\JRGerenciadorDeProgramas.exe";

            // The program is launched only in the panel-only update mode, and only if the file
            // exists at that path.
            if (App.EhParaAtualizarSomenteOPainel && UtilTratarArquivos.ObterSeArquivoOUPastaExiste(caminhoAtualizador))
                UtilTratarArquivos.ExecutarPrograma(caminhoAtualizador, "", false);
        }

    }
}
