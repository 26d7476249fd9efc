/*
 * Window that runs an uninstall IUtilitario when the user presses Avançar and shows its progress
 * until it ends. The click starts the steps, then a loop runs every 10 ms. While the utility
 * reports it is processing, the loop shows the progress grid and disables Avançar. Each pass
 * copies the current step's text and percentage into the bar, and the window closes once the
 * utility reports completion. Cancelar just closes, and startup errors are shown in a message box
 * before closing.
 */
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using Compartilhado.Util;
using System;
using System.Threading.Tasks;
using System.Windows;

namespace JRUtilitariosDeInstalacao.Apresentacao
{
    /// <summary>
    /// Lógica interna para DesinstaladorPadrao.xaml
    /// </summary>
    public partial class DesinstaladorPadrao : Window
    {
        private IUtilitario _desinstalador;

        public DesinstaladorPadrao(IUtilitario desinstalador)
        {
            InitializeComponent();
            _desinstalador = desinstalador;
        }

        private void Voltar()
        {
            Close();
        }

        private void btAvancar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                _desinstalador.ExecutarEtapas();

                // Not awaited, so the click handler returns while the loop keeps running across
                // its awaits.
                VerificaStatusProgressBar();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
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
                GridpbStatus.Visibility = this._desinstalador.ObterEstahProcessando() ? Visibility.Visible : Visibility.Collapsed;
                btAvancar.IsEnabled = !this._desinstalador.ObterEstahProcessando();

                await this.Dispatcher.BeginInvoke(new Action(() =>
                {
                    AtualizarProgressBar();
                }));

                await Task.Delay(10);
            } while (!this._desinstalador.ObterEstahConluido());

            await this.Dispatcher.BeginInvoke(new Action(() =>
            {
                Voltar();
            }));
        }

        private void AtualizarProgressBar()
        {
            var etapa = _desinstalador.ObterEtapaAtual();
            AtualizarDadosProgressBar(etapa.Descricao, etapa.Porcentagem);
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // The subtitle names the program given by ObterNome.
            tbSubTitulo.Text = $"\nRemovendo {_desinstalador.ObterNome()}, clique em Avançar\npara continuar.";
        }
    }
}
