/*
 * Window that runs an install IUtilitario when the user presses Avançar and shows its progress
 * until it ends. The click starts the steps in the background, then a loop polls every 10 ms.
 * While the utility reports it is processing, the loop shows the progress grid and disables
 * Avançar. Each pass copies the current step's description and percentage into the bar, and the
 * window closes once ObterEstahConluido is true. Startup errors go to TratarErro and close the
 * window, while Cancelar just closes it.
 */
using JRUtilitariosDeInstalacao.Apresentacao;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using Compartilhado.Util;
using System;
using System.Threading.Tasks;
using System.Windows;

namespace JRUtilitariosDeInstalacao.Apresentacao
{
    /// <summary>
    /// Lógica interna para InstaladorPadrao.xaml
    /// </summary>
    public partial class InstaladorPadrao : Window
    {
        private readonly IUtilitario _instalador;

        public InstaladorPadrao(IUtilitario instalador)
        {
            InitializeComponent();
            _instalador = instalador;
        }

        private void Voltar()
        {
            Close();
        }

        private void btAvancar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                _instalador.ExecutarEtapas();

                // Not awaited, so the handler returns while the loop continues through its awaits.
                VerificaStatusProgressBar();
            }
            catch (Exception ex)
            {
                CompartilhadoUtilTratarErros.TratarErro(ex);
                Voltar();
            }
        }

        private void btCancelar_Click(object sender, RoutedEventArgs e)
        {
            Voltar();
        }

        public void AtualizarDadosProgressBar(string descricao, double valor)
        {
            pbStatusDescricao.Text = descricao;
            pbStatus.Value = valor;
        }

        private async Task VerificaStatusProgressBar()
        {
            do
            {
                GridpbStatus.Visibility = this._instalador.ObterEstahProcessando() ? Visibility.Visible : Visibility.Collapsed;
                btAvancar.IsEnabled = !this._instalador.ObterEstahProcessando();

                this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    AtualizarProgressBar();
                }))
                .Wait();

                await Task.Delay(10);
            } while (!this._instalador.ObterEstahConluido());

            this.Dispatcher.BeginInvoke(new Action(() =>
            {
                Voltar();
            }))
            .Wait();
        }

        private void AtualizarProgressBar()
        {
            // Before the steps exist, or after all of them have run, ObterEtapaAtual gives a
            // placeholder "Aguarde" step at 0 percent.
            var etapa = _instalador.ObterEtapaAtual();


            AtualizarDadosProgressBar(etapa.Descricao, etapa.Porcentagem);
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            tbSubTitulo.Text = $"\nAo instalador {_instalador.ObterNome()}, clique em avançar para" +
                $"\ncontinuar.";
        }
    }
}
