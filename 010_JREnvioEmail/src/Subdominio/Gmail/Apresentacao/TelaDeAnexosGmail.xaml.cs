/*
 * Code-behind for a window that lists the files in the Drive attachment folder and lets the user
 * upload or delete one, all through MotorTelaDeAnexosGmailServico. After each action, the grid is
 * reloaded from Drive.
 */
using System.Windows;
using System.Windows.Input;
using Google.Apis.Drive.v3.Data;
using JREnvioEmail.Subdominio.Gmail.Servico;

namespace JREnvioEmail.Subdominio.Gmail.Apresentacao
{
    public partial class TelaDeAnexosGmail : Window
    {
        private readonly MotorTelaDeAnexosGmailServico _motor;

        public TelaDeAnexosGmail(DriverGmailServico driverGmailServico)
        {
            _motor = new MotorTelaDeAnexosGmailServico(driverGmailServico);
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            AtualizarGridPrincipal();
        }

        private void AtualizarGridPrincipal()
        {
            GridPrincipal.ItemsSource = _motor.ObterListaDeAnexos();
            // Items.Refresh redraws the rows even when the new source holds the same items.
            GridPrincipal.Items.Refresh();
        }

        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.Escape:
                    Fechar();
                    break;
            }
        }


        private void Fechar()
        {
            Close();
        }

       

        private void BotaoSubirArquivo_Click(object sender, RoutedEventArgs e)
        {
            _motor.SubirArquivo();
            AtualizarGridPrincipal();
        }

        private void BotaoExcluirArquivo_Click(object sender, RoutedEventArgs e)
        {
            // File here is the Drive metadata type, so the selected row object goes straight to
            // the delete call. Without a selection nothing is deleted, but the grid is still
            // reloaded.
            if (GridPrincipal.SelectedItem != null)
            {
                _motor.DeletarAnexo(GridPrincipal.SelectedItem as File);
            }

            AtualizarGridPrincipal();
        }
    }
}
