/*
 * Main window that lists the stored connections and offers add, edit (by button or double-click)
 * and delete. Each action goes through the engine, which owns the list and writes it back after a
 * change. AtulizarJanela then binds the list to a fresh read from storage. A selected row is
 * passed as a list index, which matches the engine's Conexoes index because the displayed list and
 * Conexoes come from the same read. Errors are shown in a message box, including the engine's
 * "cancelled" exception when a dialog closes without saving.
 */
using System;
using System.Windows;
using System.Windows.Input;
using Criptografia.Dominio.Entidades;

namespace Criptografia.Apresentacao
{
    /// <summary>
    ///     Interaction logic for JanelaInicial.xaml
    /// </summary>
    public partial class JanelaInicial
    {
        private readonly MotorJanelaInicialCripto _motor;
        /// <summary>
        /// Index of the selected row, set by ObterConexaoSelecionada just before each edit or
        /// delete.
        /// </summary>
        private int _conexaoSelecionada;

        public JanelaInicial()
        {
            _motor = new MotorJanelaInicialCripto();

            InitializeComponent();
        }

        #region  eventos

        void Adicionar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // A cancelled dialog throws, so the refresh is skipped and the cancel message is
                // shown instead.
                _motor.AdicionarConexao();
                AtulizarJanela();
            }
            catch (Exception exception)
            {
                MessageBox.Show(exception.Message);
            }
        }

        void Editar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ObterConexaoSelecionada();
                _motor.EditarConexao(_conexaoSelecionada);
                AtulizarJanela();
            }
            catch (Exception exception)
            {
                MessageBox.Show(exception.Message);
            }
        }

        void Excluir_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ObterConexaoSelecionada();
                _motor.ExcluirConexao(_conexaoSelecionada);
                AtulizarJanela();
                // Shown only after the delete has been saved and the list reloaded.
                MessageBox.Show("Conexão Excluida com sucesso.");
            }
            catch (Exception exception)
            {
                MessageBox.Show(exception.Message);
            }
        }

        void Window_Loaded(object sender, RoutedEventArgs e)
        {
            AtulizarJanela();
        }

        void AtulizarJanela()
        {
            // Each call rereads storage through the engine, which also replaces its Conexoes,
            // keeping the displayed rows and the engine's indices aligned.
            ListaDeConexoes.ItemsSource = _motor.ObterConexoes();
        }

        void ObterConexaoSelecionada()
        {
            // SelectedIndex is -1 when no row is selected; throwing here stops the edit or delete
            // and the caller shows this message.
            if (ListaDeConexoes.SelectedIndex == -1)
                throw new Exception("Conexao não está selecionada, selecione uma Conexão.");

            _conexaoSelecionada = ListaDeConexoes.SelectedIndex;
        }

        void ListaDeConexoes_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                ObterConexaoSelecionada();
                // Same path as the edit button: select, edit through the dialog, then reload.
                _motor.EditarConexao(_conexaoSelecionada);
                AtulizarJanela();
            }
            catch (Exception exception)
            {
                MessageBox.Show(exception.Message);
            }
        }

        void Window_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                var element = e.OriginalSource as UIElement;
                element?.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            }
        }

        #endregion;
    }
}
