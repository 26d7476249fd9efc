/*
 * Login window: it picks a user from the service's list, checks the typed password and the access
 * flag, then opens the main window with the same service. The constructor does all the work: it
 * loads the users, and when there are none it skips login and opens the main window directly;
 * otherwise it shows itself modally. Enter and the button run the same check, Escape closes, and
 * failures go to the shared error handler as RetornoErro messages.
 */
using JREnvioEmail.Dominio.Entidades;
using JREnvioEmail.Servico;
using JREnvioEmail.Util;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using UtilTratarErros.Dominio.Entidades;

namespace JREnvioEmail.Apresentacao
{
    /// <summary>
    /// Interação lógica para TelaDeLogin.xaml
    /// </summary>
    public partial class TelaDeLogin : Window
    {
        private JREnvioEmailServico _servico;

        public TelaDeLogin(JREnvioEmailServico servico)
        {
            this._servico = servico;
            InitializeComponent();
            // Runs after InitializeComponent because it fills cBUsuario and may call ShowDialog,
            // so the constructor returns only after the login window or the main window has
            // closed.
            Inicializar();
        }

        private void Inicializar()
        {
            List<Usuario> usuarios = this._servico.ObterUsuarios();

            if (usuarios.Count < 1)
            { 
                AbrirMainWindow();
                return;
            }

            // Items is cleared before ItemsSource is set, since WPF refuses ItemsSource while
            // Items still holds entries.
            this.cBUsuario.Items.Clear();
            this.cBUsuario.ItemsSource = usuarios;
            this.cBUsuario.SelectedIndex = 0;
            this.TxBoxSenha.Focus();
            this.ShowDialog();
        }

        private void BotaoPrincipal_Click(object sender, RoutedEventArgs e)
        {
            this.VerificarSenhaDigitada();
        }

        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
                this.VerificarSenhaDigitada();

            if (e.Key == Key.Escape)
                this.Close();
        }

        private void VerificarSenhaDigitada()
        {
            Usuario usuarioSelecionado = (Usuario)this.cBUsuario.SelectedItem;

            try
            {

                // An empty selection or a blank password returns quietly, with no message.
                if (usuarioSelecionado == null || String.IsNullOrWhiteSpace(this.TxBoxSenha.Password))
                    return;
                
                // The password is checked before the access flag, so a wrong password reports code
                // 1 even for a user without access.
                if (!usuarioSelecionado.ValidarSenha(this.TxBoxSenha.Password))
                    throw new RetornoErro("Senha inválida, verifique o cadastro do usuário.", 1, true);
                
                if (!usuarioSelecionado.PossuiAcesso())
                    throw new RetornoErro("Usuário não possui acesso, verifique o cadastro do usuário.", 2, true);

                AbrirMainWindow();
            }
            catch (Exception ex)
            {
                TratarErros.TratarErro(ex);
            }
        }

        private void AbrirMainWindow()
        {
            MainWindow mainWindow = new MainWindow(this._servico);
            mainWindow.ShowDialog();
            // Close runs only after the main window's modal loop ends, so the login window stays
            // open behind it until then.
            this.Close();
        }


    }
}
