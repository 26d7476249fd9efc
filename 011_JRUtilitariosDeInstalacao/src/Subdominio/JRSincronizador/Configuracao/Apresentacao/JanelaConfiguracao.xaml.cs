/*
 * WPF dialog for editing the server and port of the sincronizador configuration. On construction
 * it loads the configuration from .\Config.ini and copies it into the text boxes. Avançar reads
 * the boxes, validates them and saves the file, then sets the public Avancar flag and closes.
 * Testar validates and runs an HTTP check without saving. The caller reads Avancar after
 * ShowDialog returns to learn whether the user confirmed a saved configuration.
 */
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Configuracao.Dominio;
using System;
using System.Windows;
using System.Windows.Input;
using UtilTratarErros.Dominio.Constantes;

namespace JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Configuracao.Apresentacao
{
    /// <summary>
    /// Interação lógica para JanelaConfiguracao.xaml
    /// </summary>
    public partial class JanelaConfiguracao : Window
    {
        /// <summary>
        /// Holds either the configuration loaded from the file or the last one that passed
        /// validation; a failed validation leaves it unchanged.
        /// </summary>
        private ConfiguracaoJRSincronizador _configuracao;
        /// <summary>
        /// Stays false on Cancelar, on closing the window, or when saving throws, so only a
        /// successful save lets the caller proceed.
        /// </summary>
        public bool Avancar;

        #region Construtor
        public JanelaConfiguracao()
        {
            InitializeComponent();
            // Must run before AtualizarTela, which copies these values into the text boxes.
            _configuracao = ConfiguracoesHelper.ObterConfiguracaoDoArquivoLocal();
            AtualizarTela();
        }

        #endregion

        #region Eventos

        private void btAvancar_Click(object sender,RoutedEventArgs e)
        {
            try
            {
                // The order matters: if validation or the write throws, Avancar is never set and
                // the window stays open with the error shown.
                ObterConfiguracoesDaTela();
                ConfiguracoesHelper.SalvarConfiguracaoDoArquivoLocal(_configuracao);
                Avancar = true;
                Voltar();
            }
            catch(Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        #endregion

        #region Métodos

        private void Voltar()
        {
            Close();
        }
        
        /// <summary>
        /// The two-argument constructor resets Caminho to the default "/api/v1/", so a custom path
        /// read from the file is replaced by the default on the next save.
        /// </summary>
        private void ObterConfiguracoesDaTela()
        {
            var config = new ConfiguracaoJRSincronizador (TxBoxServidor.Text.Trim(),
                                                            TxBoxPorta.Text.Trim());
            // EhValida throws on invalid input, so the assignment below only runs for valid
            // values.
            config.EhValida();
            _configuracao = config;
        }

        private void AtualizarTela()
        {
            TxBoxServidor.Text = _configuracao.Servidor;
            TxBoxPorta.Text = _configuracao.Porta;
        }

        #endregion

        #region Métodos Auxiliares para a tela

        /// <summary>
        /// Enter moves focus to the next control, as Tab does, so the user can move through the
        /// fields with the keyboard.
        /// </summary>
        private void TxBoxNome_KeyDown(object sender,KeyEventArgs e)
        {
            if(e.Key == Key.Return)
            {
                var keyboardFocus = e.OriginalSource as UIElement;
                if(keyboardFocus == null)
                    return;

                keyboardFocus.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            }
        }

        /// <summary>
        /// Selects the whole text when a box gains focus, so typing replaces the old value.
        /// </summary>
        private void TxBoxNome_GotFocus(object sender,RoutedEventArgs e)
        {
            var text = sender as System.Windows.Controls.TextBox;
            if(!string.IsNullOrEmpty(text.Text))
            {
                text.SelectionStart = 0;
                text.SelectionLength = text.Text.Length;
            }
        }

        private void btCancelar_Click(object sender,RoutedEventArgs e)
        {
            Voltar();
        }

        /// <summary>
        /// The test uses the screen values and replaces _configuracao in memory, but it does not
        /// write the file.
        /// </summary>
        private void btTestar_Click(object sender,RoutedEventArgs e)
        {
            try
            {
                ObterConfiguracoesDaTela();
                if(ConfiguracoesHelper.TestarGSNAPI(_configuracao))
                    MessageBox.Show("Teste realizado com Sucesso", "Aviso", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch(Exception ex)
            {

                // Unlike Avançar, which shows only the message, failures here go to the shared
                // error handler.
                CompartilhadoUtilTratarErros.TratarErro(ex);
            }

        }

        #endregion

    }
}
