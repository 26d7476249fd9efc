/*
 * A modal dialog that the engine opens with a starting connection, either to add a connection or
 * to edit one. On load the connection's fields fill the boxes. Save builds a new connection from
 * the boxes and validates it. Only when it is valid is it stored in the public Conexao field
 * before the window closes, so the caller treats a null Conexao as cancelled. Validation and test
 * failures appear in message boxes and leave the window open. The reveal button switches between a
 * password box and a plain text box whose contents are kept equal.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Criptografia.Dominio.Entidades;
using MySql.Data.MySqlClient;

namespace Criptografia.Apresentacao
{
    /// <summary>
    ///     Interaction logic for JanelaConexao.xaml
    /// </summary>
    public partial class JanelaConexao
    {
        /// <summary>
        /// Engine supplied by the caller; used here only to test a connection.
        /// </summary>
        private readonly MotorJanelaInicialCripto _motor;
        private bool _exibir;
        /// <summary>
        /// Connection shown on load; Cancel clears it, but the caller reads Conexao instead.
        /// </summary>
        public ConexaoODBC _conexao;

        /// <summary>
        /// Result read by the caller after ShowDialog; remains null after cancel, a title-bar close
        /// or failed validation.
        /// </summary>
        public ConexaoODBC Conexao;

        public JanelaConexao(MotorJanelaInicialCripto motor, ConexaoODBC conexao)
        {
            _motor = motor;
            _conexao = conexao;
            InitializeComponent();
        }


        void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // The starting connection must be non-null here; focusing the name box afterwards
            // selects its text through TxBoxNome_GotFocus.
            CarregarConexaoNaTela(_conexao);
            TxBoxNome.Focus();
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
            return new ConexaoODBC(TxBoxNome.Text, TxBoxServidor.Text, TxBoxPorta.Text, TxBoxUsuario.Text,
                TxBoxSenha.Password, TxBoxBanco.Text);
        }

        #region Eventos

        void Cancelar_Click(object sender, RoutedEventArgs e)
        {
            // Conexao is not touched, so it is still null, and that null is what tells the caller
            // nothing was saved.
            _conexao = null;
            this.Close();
        }

        void Salvar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var conexao = ObterConexaoPreenchidaNaTela();

                // EhValido throws on the first blank field instead of returning false, so an
                // invalid form goes to the catch, shows the message and keeps the window open.
                if (conexao.EhValido())
                {
                    Conexao = conexao;

                    this.Close();
                }
            }
            catch (Exception exception)
            {
                MessageBox.Show(exception.Message);
            }
        }

        void Testar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Test uses the string with a 5-second timeout and no name; an error opening the
                // connection is shown and nothing is saved.
                _motor.TestarConexaoComOBanco(ObterConexaoPreenchidaNaTela().ObterStringConexaoOdbcParaTeste());
                MessageBox.Show("Testado com sucesso");
            }
            catch (Exception exception)
            {
                MessageBox.Show(exception.Message);
            }
        }

        void TxBoxNome_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // Enter moves focus to the next control, like Tab.
                var element = e.OriginalSource as UIElement;
                element?.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            }
        }

        private void TxBoxNome_GotFocus(object sender, RoutedEventArgs e)
        {
            var txBox = (sender as TextBox);
            // Selecting all text on focus lets typing overwrite it; empty boxes are skipped.
            if (!string.IsNullOrEmpty(txBox.Text))
            {
                txBox.SelectionStart = 0;
                txBox.SelectionLength = txBox.Text.Length;
            }
        }

        private void BtExibir_Click(object sender, RoutedEventArgs e)
        {
            ExibirSenha();
        }

        private void ExibirSenha()
        {
            // On hide, the revealed text is also copied back explicitly; TextChanged already keeps
            // it in sync, so both paths leave the boxes equal.
            _exibir = !_exibir;
            if (_exibir)
            {
                TxBoxSenha.Visibility = Visibility.Collapsed;
                TxBoxSenhaRevelada.Visibility = Visibility.Visible;
                TxBoxSenhaRevelada.Text = TxBoxSenha.Password;
            }
            else
            {
                TxBoxSenha.Visibility = Visibility.Visible;
                TxBoxSenhaRevelada.Visibility = Visibility.Collapsed;
                TxBoxSenha.Password = TxBoxSenhaRevelada.Text;
            }
        }

        private void TxBoxSenhaRevelada_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Every edit in the visible text box is mirrored into the password box, which is the
            // one ObterConexaoPreenchidaNaTela reads.
            TxBoxSenha.Password = TxBoxSenhaRevelada.Text;
        }

        #endregion;
    }
}
