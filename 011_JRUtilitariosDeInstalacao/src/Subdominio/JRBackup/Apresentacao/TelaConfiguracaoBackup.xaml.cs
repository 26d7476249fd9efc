/*
 * A WPF window for editing the backup settings. On load it fills the source, destination and six
 * time boxes from the saved file. The browse buttons fill the boxes through the engine's dialogs,
 * and the time boxes are masked as the user types. Avançar saves, sets Avancar and closes.
 * Cancelar closes without saving, so Avancar stays false for the caller that reads it after the
 * window closes.
 */
using JRUtilitariosDeInstalacao.Subdominio.JRBackup.Aplicacao;
using JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Entidades;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace JRUtilitariosDeInstalacao.Subdominio.JRBackup.Apresentacao
{
    /// <summary>
    /// Interaction logic for TelaConfiguracaoBackup.xaml
    /// </summary>
    public partial class TelaConfiguracaoBackup : Window
    {
        #region Atributos e Construtor

        /// <summary>
        /// The caller reads this after the window closes. Only the Avançar button sets it to true.
        /// </summary>
        public bool Avancar = false;
        readonly MotorTelaDeConfiguracaoBackupJR _motor;

        public TelaConfiguracaoBackup()
        {
            InitializeComponent();
            _motor = new MotorTelaDeConfiguracaoBackupJR();
        }

        #endregion

        #region Eventos

        /// <summary>
        /// Enter moves focus to the next control, the same as Tab.
        /// </summary>
        private void TxBoxNome_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                UIElement elemento = e.OriginalSource as UIElement;
                if (elemento == null)
                    return;
                elemento.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            }
        }

        /// <summary>
        /// Selecting all the text on focus means typing replaces the old value.
        /// </summary>
        private void TxBoxNome_GotFocus(object sender, RoutedEventArgs e)
        {
            TextBox txBox = sender as TextBox;
            if (!string.IsNullOrEmpty(txBox.Text))
            {
                txBox.SelectionStart = 0;
                txBox.SelectionLength = txBox.Text.Length;
            }
        }

        /// <summary>
        /// The settings are saved before the flag is set and the window closes, so a caller that
        /// sees Avancar true finds the file already written.
        /// </summary>
        private void btAvancar_Click(object sender, RoutedEventArgs e)
        {
            SalvarConfiguracaoEmTela();
            Avancar = true;
            Voltar();
        }

        private void btCancelar_Click(object sender, RoutedEventArgs e)
        {
            Voltar();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            ConfiguracaoBackupJR configuracaoJR = _motor.ObterConfiguracoes();
            tbOrigem.Text = configuracaoJR.DiscoOrigem;
            tbDestino1.Text = configuracaoJR.DestinhoPrincipal;
            tbDestino2.Text = configuracaoJR.DestinoSecundario;
            
            // Times 1 to 6 fill the six Hora boxes. In the file they sit in slots 4 to 9.
            Hora1.Text = configuracaoJR.ObterHoraAgendada(1);
            Hora2.Text = configuracaoJR.ObterHoraAgendada(2);
            Hora3.Text = configuracaoJR.ObterHoraAgendada(3);
            Hora4.Text = configuracaoJR.ObterHoraAgendada(4);
            Hora5.Text = configuracaoJR.ObterHoraAgendada(5);
            Hora6.Text = configuracaoJR.ObterHoraAgendada(6);
        }

        /// <summary>
        /// Setting Text here raises TextChanged again. MascaraHora returns text that already has a
        /// colon unchanged, so the nested call stops there. Replacing Text resets the caret, so it
        /// is moved back to the end.
        /// </summary>
        private void Hora_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox txBox = (TextBox)sender;
            txBox.Text = _motor.MascaraHora(txBox.Text);
            txBox.Select(txBox.Text.Length, 0);
        }

        private void btObterOrigem_Click(object sender, RoutedEventArgs e)
        {
            // An empty result means the dialog was dismissed, so the current value is kept.
            string disco = _motor.ObterDiscoDeOrigem();
            if (!string.IsNullOrWhiteSpace(disco))
                tbOrigem.Text = disco;
        }

        private void btObterDestino1_Click(object sender, RoutedEventArgs e)
        {
            string caminho = _motor.ObterCaminhoDestino();
            if (!string.IsNullOrWhiteSpace(caminho))
                tbDestino1.Text = caminho;
        }

        private void btObterDestino2_Click(object sender, RoutedEventArgs e)
        {
            string caminho = _motor.ObterCaminhoDestino();
            if (!string.IsNullOrWhiteSpace(caminho))
                tbDestino2.Text = caminho;
        }

        #endregion
        #region Metodos
        private void SalvarConfiguracaoEmTela()
        {
            // The crypto path is always saved as C:\RALTERO\, replacing whatever was loaded from
            // slot 24. The arguments are in the order source, main destination, secondary
            // destination, crypto path.
            ConfiguracaoBackupJR configuracaoJR = new(tbOrigem.Text.Trim(), tbDestino1.Text.Trim(), tbDestino2.Text.Trim(), @"C:\RALTERO\");
            configuracaoJR.AdicionarHoraAgendada(new System.Collections.Generic.List<string> { Hora1.Text, Hora2.Text, Hora3.Text, Hora4.Text, Hora5.Text, Hora6.Text });
            _motor.SalvarConfiguracoes(configuracaoJR);
        }

        private void Voltar()
        {
            Close();
        }

        #endregion
    }
}
