/*
 * WPF dialog where the user edits the ordered list of network printers. On load it takes the saved
 * list from the motor. Add, delete, up and down change _impressoras and then call AtualizarGrid,
 * which sorts by Numero, renumbers from 1 and rebinds the grid. Advance is refused while any path
 * is blank; otherwise the list is saved, Avancar is set and the window closes. Cancel closes with
 * Avancar left false, which the caller reads after ShowDialog.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Aplicacao;
using JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Dominio.Entidades;

namespace JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Apresentacao
{
    /// <summary>
    /// Lógica interna para ConfiguracaoImpressoras.xaml
    /// </summary>
    public partial class ConfiguracaoImpressoras
    {
        /// <summary>
        /// Becomes true only after the list has been saved, so the caller can tell an advance from
        /// a cancel or a window closed with its X.
        /// </summary>
        public bool Avancar;
        private readonly MotorTelaConfiguracaoImpressao _motor;
        private List<ConfiguracaoImpressora> _impressoras;
        /// <summary>
        /// Each read asks the motor again and gets a fresh list.
        /// </summary>
        public List<string> Modelos => _motor.ObterModelos();
        public ConfiguracaoImpressoras()
        {
            InitializeComponent();
            _motor = new MotorTelaConfiguracaoImpressao();
        }

        /// <summary>
        /// Enter acts like Tab and moves focus to the next control.
        /// </summary>
        private void TxBoxNome_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                if (!(e.OriginalSource is UIElement element)) return;
                element.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
            }
        }

        private void TxBoxNome_GotFocus(object sender, RoutedEventArgs e)
        {
            TextBox textBox = sender as TextBox;
            // Selects the whole value on focus so typing replaces it; an empty box is left alone.
            if (!string.IsNullOrEmpty(textBox.Text))
            {
                textBox.SelectionStart = 0;
                textBox.SelectionLength = textBox.Text.Length;
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            _impressoras = _motor.ObterConfiguracaoTemporaria();
            AtualizarGrid();
        }

        private void btAvancar_Click(object sender, RoutedEventArgs e)
        {
            // Only Caminho is checked; a blank or whitespace-only path on any row blocks saving,
            // and Modelo is not validated.
            if (_impressoras.Where(i => string.IsNullOrWhiteSpace(i.Caminho)).Any())
                MessageBox.Show("Caminho inválido, verifique se o caminho de todas as impressoras foi preenchido", "Aviso",
                                MessageBoxButton.OK, MessageBoxImage.Information);
            else
                ExecutarAvanco();
        }

        private void ExecutarAvanco()
        {
            _motor.SalvarConfiguracoes(_impressoras);
            Avancar = true;
            Voltar();
        }

        private void btCancelar_Click(object sender, RoutedEventArgs e)
        {
            Voltar();
        }

        private void btExlcuir_Click(object sender, RoutedEventArgs e)
        {
            // The button's DataContext is its row's item; the gap this leaves in the numbering is
            // closed by AtualizarGrid.
            _impressoras.Remove((ConfiguracaoImpressora)((Button)sender).DataContext);
            AtualizarGrid();
        }

        private void btSalvar_Click(object sender, RoutedEventArgs e)
        {
            // Count + 1 makes the new row sort last; its empty path must be filled before
            // advancing.
            _impressoras.Add(new ConfiguracaoImpressora(_impressoras.Count + 1, "EPSONT20",""));
            AtualizarGrid();
        }

        private void AtualizarGrid()
        {
            // Sorting and then renumbering by index keeps Numero consecutive from 1, for example
            // 1, 3, 4 after deleting row 2 becomes 1, 2, 3. OrderBy is stable, so equal numbers
            // keep their list order.
            _impressoras = _impressoras.OrderBy(i => i.Numero).ToList();
            _impressoras.ForEach(i => i.Numero = _impressoras.IndexOf(i) + 1);
            // The entity raises no change notifications, so the source is cleared and set again to
            // make the grid redraw the new numbers.
            ListaDeImpressoras.ItemsSource = null;
            ListaDeImpressoras.ItemsSource = _impressoras;
        }


        private void Voltar()
        {
            Close();
        }

        private void btParaCima_Click(object sender, RoutedEventArgs e)
        {
            var atual = (ConfiguracaoImpressora)((Button) sender).DataContext;
            var posicao = atual.Numero;
            // Swaps numbers with the neighbour one above, which relies on the consecutive
            // numbering kept by AtualizarGrid; moving row 3 up gives it 2 and gives the old row 2
            // the value 3. Row 1 stays put.
            if (posicao > 1)
            {
                var aux = _impressoras.Where(i => i.Numero == atual.Numero - 1).FirstOrDefault();
                atual.Numero = aux.Numero;
                aux.Numero = posicao;
            }
            AtualizarGrid();
        }

        private void btParaBaixo_Click(object sender, RoutedEventArgs e)
        {
            var atual = (ConfiguracaoImpressora)((Button)sender).DataContext;
            var posicao = atual.Numero;
            // The last row, whose Numero equals Count, cannot move down.
            if (posicao < _impressoras.Count())
            {
                var aux = _impressoras.Where(i => i.Numero == atual.Numero + 1).FirstOrDefault();
                atual.Numero = aux.Numero;
                aux.Numero = posicao;
            }
            AtualizarGrid();
        }
    }
}
