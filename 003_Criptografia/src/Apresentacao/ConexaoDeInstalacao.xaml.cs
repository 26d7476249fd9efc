/*
 * Lets the user fill in one MySQL connection and save it to the connection file at the given path.
 * On load, the fields take the first stored connection, or defaults built from the given name if
 * none is stored. Advance reads the fields back into a new connection and has the engine save it.
 * It then sets Avancar and closes, so a caller can read Avancar after the window closes to learn
 * whether the user confirmed. The optional test button opens a real connection with the typed
 * values and reports the outcome in a message box.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Criptografia.Dominio.Entidades;
using MySql.Data.MySqlClient;

namespace Criptografia.Apresentacao
{
    /// <summary>
    /// Interaction logic for ConexaoDeInstalacao.xaml
    /// </summary>
    public partial class ConexaoDeInstalacao
    {
        /// <summary>
        /// Whether the plain text box, rather than the password box, is showing the password;
        /// flipped by each click of the reveal button.
        /// </summary>
        private bool _exibir = false;
        /// <summary>
        /// Set only by the advance button, just before closing; stays false when the window is
        /// closed by cancel or by the title bar.
        /// </summary>
        public bool Avancar = false;
        private string _nome;
        
        private readonly MotorJanelaInicialCripto _motor;
        
        public ConexaoDeInstalacao(string nome = "",string caminho = "", bool habilitarTesteDeConexao = true)
        {
            InitializeComponent();
            // caminho is passed through as given, so the default empty string replaces the
            // engine's own default file path; the engine reads stored connections as soon as it is
            // built.
            _motor = new MotorJanelaInicialCripto(caminho);
            _nome = nome;
            btTestar.Visibility = habilitarTesteDeConexao ? Visibility.Visible : Visibility.Collapsed;
        }

        private void TxBoxNome_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // Enter behaves like Tab here: focus moves to the next control in tab order.
                var element = e.OriginalSource as UIElement;
                element?.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            }
        }

        #region Eventos
        private void TxBoxNome_GotFocus(object sender, RoutedEventArgs e)
        {
            var txBox = (sender as TextBox);
            // Selects all existing text on focus so typing replaces it; an empty box is left
            // alone.
            if (!string.IsNullOrEmpty(txBox.Text))
            {
                txBox.SelectionStart = 0;
                txBox.SelectionLength = txBox.Text.Length;
            }
        }

        private void btCancelar_Click(object sender, RoutedEventArgs e)
        {
            Voltar();
        }

        private void BotaoSimplesPadrao_Click(object sender, RoutedEventArgs e)
        {
            // First click sets _exibir true, hides the password box, shows the text box and copies
            // the password into it; the next click hides the text box again and keeps its text as
            // it was.
            _exibir = !_exibir;
            TxBoxSenha.Visibility = _exibir ? Visibility.Collapsed : Visibility.Visible;
            TxBoxSenhaRevelada.Visibility = _exibir  ? Visibility.Visible : Visibility.Collapsed;
            TxBoxSenhaRevelada.Text = _exibir ? TxBoxSenha.Password : TxBoxSenhaRevelada.Text;
        }

        private void TxBoxSenhaRevelada_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Keeps the password box equal to the revealed text, so edits made while revealed
            // survive hiding and are what ObterConexaoPreenchidaNaTela reads.
            TxBoxSenha.Password = TxBoxSenhaRevelada.Text;
        }


        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            CarregarConexao();
        }
        #endregion;


        void CarregarConexao()
        {
            var conexoes = _motor.ObterConexoes();
            Subtitulo.Text = _nome;

            // With nothing stored, a default connection is built: name and database both take
            // _nome, or a fixed fallback when _nome is blank, with server localhost, port 3306 and
            // user root.
            CarregarConexaoNaTela(conexoes.Any()? conexoes.FirstOrDefault(): new ConexaoODBC(string.IsNullOrWhiteSpace(_nome) ? "raltero" : _nome, "localhost", "3306", "root", "SENHA_AQUI", string.IsNullOrWhiteSpace(_nome) ? "raltero" : _nome));
          
        }
        
        void CarregarConexaoNaTela(ConexaoODBC conexao)
        {
            TxBoxNome.Text = conexao.Nome;
            TxBoxServidor.Text = conexao.Servidor;
            TxBoxPorta.Text = conexao.Porta;
            TxBoxUsuario.Text = conexao.Usuario;
            TxBoxSenha.Password = conexao.Senha;
            TxBoxBanco.Text = conexao.Banco;
        }

        ConexaoODBC ObterConexaoPreenchidaNaTela()
        {
            return new ConexaoODBC(TxBoxNome.Text, TxBoxServidor.Text, TxBoxPorta.Text, TxBoxUsuario.Text, TxBoxSenha.Password, TxBoxBanco.Text);
        }


        private void btAvancar_Click(object sender, RoutedEventArgs e)
        {
            // The single-argument overload hands the application layer a list holding only this
            // connection, not the engine's full list.
            _motor.SalvarConexao(ObterConexaoPreenchidaNaTela());
            
            Avancar = true;

            Voltar();
        }

        void Voltar()
        {
            this.Close();
        }

        private void btTestar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Uses the test string, which has no name and a 5-second timeout; any failure to
                // open, such as a wrong host or credentials, lands in the catch and its message is
                // shown.
                _motor.TestarConexaoComOBanco(ObterConexaoPreenchidaNaTela().ObterStringConexaoOdbcParaTeste());
                MessageBox.Show("Testado com sucesso", "Aviso", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception exception)
            {
                MessageBox.Show(exception.Message,"Erro",MessageBoxButton.OK,MessageBoxImage.Error);
            }
        }

    }
}
