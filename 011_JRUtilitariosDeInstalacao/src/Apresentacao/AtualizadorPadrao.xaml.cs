/*
 * Modal window that starts an IUtilitario's steps as soon as it loads and shows their progress
 * until they finish. Loading calls ExecutarEtapas, which runs the steps in the background. It then
 * starts a polling loop that reads ObterEtapaAtual every 100 ms to refresh the text and progress
 * bar, and closes the window once ObterEstahConluido reports true. An exception in either part
 * closes the window.
 */
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using System;
using System.Windows;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Apresentacao
{
    /// <summary>
    /// Lógica interna para AtualizadorPadrao.xaml
    /// </summary>
    public partial class AtualizadorPadrao : Window
    {
        private readonly IUtilitario _utilitario;

        public AtualizadorPadrao(IUtilitario utilitario)
        {
            InitializeComponent();
            _utilitario = utilitario;
        }

        /// <summary>
        /// Errors thrown while starting the steps go to TratarErro and close the window. The
        /// polling loop is started without awaiting and handles its own errors.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                _utilitario.ExecutarEtapas();

                VerificaStatusDaAtualizacao();
            }
            catch (Exception ex)
            {
                CompartilhadoUtilTratarErros.TratarErro(ex);
                Close();
            }

        }

        private async Task VerificaStatusDaAtualizacao()
        {
            try
            {
                do
                {
                   this.Dispatcher.BeginInvoke(new Action(() =>
                   {
                       AtualizarTela();
                   }))
                   .Wait();

                   await Task.Delay(TimeSpan.FromSeconds(0.1));
                } while (!_utilitario.ObterEstahConluido());

                
                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    Voltar();
                }))
                .Wait();
            }
            catch (Exception)
            {
                Close();
            }

        }

        private void AtualizarTela()
        {
            var etapa = _utilitario.ObterEtapaAtual();

            tbDescricao.Text = etapa.Descricao;
            ProgressBarPrincipal.Value = etapa.Porcentagem;
            // Tag holds the percentage as text, so a step at 45 puts "45%" there.
            ProgressBarPrincipal.Tag = $"{etapa.Porcentagem}%";
        }

        private void Voltar()
        {
            Close();
        }
    }
}
