/*
 * WPF window for editing a custom label record: the page grid (paper size, rows, columns, start
 * and end positions), the label size and margin, and the list of label elements, each with a live
 * preview. The constructor sets CadastroEtiqueta, and Window_Loaded binds the page fields, loads
 * the active elements from the service and draws both previews. Adding or deleting an element goes
 * through the service and then refreshes the type combo box, the grid and the label preview. A
 * temporary element, built for the type picked in the combo box, can be drawn in the preview
 * without being added. OperacaoCancelada and CadastroEtiqueta are public fields that hold the
 * outcome once the window closes.
 */
using JR_EtiquetaPersonalizada.Dominio.Entidades;
using JR_EtiquetaPersonalizada.Dominio.Enumeraveis;
using JR_EtiquetaPersonalizada.Servico;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace JR_EtiquetaPersonalizada.Apresentacao
{
    public partial class TelaDeCadastroDeEtiqueta : Window
    {

        private readonly EtiquetaPersonalizadaServico _servico;
        public CadastroDeEtiquetaPersonalizada CadastroEtiqueta;
        /// <summary>
        /// Starts true and becomes false only through Save or a Yes answer in Window_Closing.
        /// </summary>
        public bool OperacaoCancelada = true;

        public TelaDeCadastroDeEtiqueta(EtiquetaPersonalizadaServico servico, CadastroDeEtiquetaPersonalizada etiqueta = null)
        {
            InitializeComponent();
            _servico = servico;
            // A null argument yields a new record named "Nova etiqueta"; otherwise the window
            // works on the Clonar result of the one given.
            CadastroEtiqueta = etiqueta == null ? new CadastroDeEtiquetaPersonalizada("Nova etiqueta") : etiqueta.Clonar();
        }
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Order matters: loading the elements fills the combo box and selects index 0, and
            // AtualizarExemplo needs that selected type to build the temporary element.
            CarregarConfiguracoesDePagina();
            CarregarConfiguracoesDosElementosDaEtiqueta();
            ValidarTela();
            AtualizarExemplo();
        }

        private void CarregarPropriedadeTemporaria()
        {
            // An empty combo box means every element type is already in use; casting a null
            // SelectedItem to the enum would throw.
            if (CbElementosDaEtiqueta.Items.Count == 0)
            {
                return;
            }

            var novoElemento = _servico.ObterNovoEtiquetaElemento((EnumTipoDeElementoDeEtiqueta)CbElementosDaEtiqueta.SelectedItem, CadastroEtiqueta.GUID);
            // Marked as temporary so the preview can draw it although it is not part of the label.
            novoElemento.EhTemporario = true;
            BdPropriedadeTemporaria.DataContext = novoElemento;
        }

        private void ValidarTela()
        {
            // The ID group is shown only for records that are not new.
            GbID.Visibility = CadastroEtiqueta.EhNovo ? Visibility.Collapsed : Visibility.Visible;
        }

        private void CarregarConfiguracoesDePagina()
        {
            TbDataCriacao.DataContext = CadastroEtiqueta;
            TbDataModificacao.DataContext = CadastroEtiqueta;

            TbID.DataContext = CadastroEtiqueta;
            TbNome.DataContext = CadastroEtiqueta;

            CbTamanhoPapel.ItemsSource = Enum.GetValues(typeof(EnumTamanhoDePapelDeEtiqueta));
            CbTamanhoPapel.DataContext = CadastroEtiqueta.Papel;

            TbNumeroDeColunas.DataContext = CadastroEtiqueta.Papel;
            TbNumeroDeLinhas.DataContext = CadastroEtiqueta.Papel;

            GbPosicaoInicial.DataContext = CadastroEtiqueta.Papel.PosicaoInicial;
            GbPosicaoMaxima.DataContext = CadastroEtiqueta.Papel.PosicaoMaxima;

            tbLarguraEtiqueta.DataContext = CadastroEtiqueta.Etiqueta;
            tbAlturaEtiqueta.DataContext = CadastroEtiqueta.Etiqueta;

            GbMargem.DataContext = CadastroEtiqueta.Etiqueta.Margem;
        }

        private void CarregarConfiguracoesDosElementosDaEtiqueta()
        {
            // Keeps only active elements, so elements removed with DesativarElemento do not come
            // back on reload.
            CadastroEtiqueta.Etiqueta.Elementos = _servico.ObterElementosDaEtiqueta(CadastroEtiqueta.GUID).Where(x=>x.Ativo).ToList();
            AtualizarElementos();
            AtualizarPapelDeExemplo();
            AtualizarEtiquetaDeExemplo();
        }

        private void AtualizarEtiquetaDeExemplo()
        {
            // The temporary element is added to this clone, not to CadastroEtiqueta.
            CadastroDeEtiquetaPersonalizada etiquetaTemporaria = CadastroEtiqueta.Clonar();
            ExemploDeEtiquetas.Children.Clear();

            if (CbExibePropriedadeTemporaria.IsChecked.Value)
            {
                etiquetaTemporaria.Etiqueta.Elementos.Add((EtiquetaElemento)BdPropriedadeTemporaria.DataContext);
            }

            PreviewPaginaComEtiquetas preview = new PreviewPaginaComEtiquetas(etiquetaTemporaria);
            ExemploDeEtiquetas.Children.Add(preview);
        }

        private void AtualizarPapelDeExemplo()
        {
            ExemploDePapel.Children.Clear();
            var preview = new PreviewPaginaColunasElinhas(CadastroEtiqueta.Papel)
            {
                VerticalAlignment = VerticalAlignment.Center,
                HorizontalAlignment = HorizontalAlignment.Center
            };
            ExemploDePapel.Children.Add(preview);
        }

        private void BtSalvar_Click(object sender, RoutedEventArgs e)
        {
            OperacaoCancelada = false;
            Fechar();
        }

        private void BtCancelar_Click(object sender, RoutedEventArgs e)
        {
            Fechar();
        }

        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.Return:
                    // Enter moves focus to the next control, the way Tab does.
                    var elementoComFoco = (UIElement)e.OriginalSource;
                    if (elementoComFoco == null)
                    {
                        return;
                    }

                    elementoComFoco.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
                    break;

                case Key.Escape:
                    Fechar();
                    break;
            }
        }

        private void BotaoBase_Click(object sender, RoutedEventArgs e)
        {
            if (CbElementosDaEtiqueta.Items.Count == 0)
            {
                return;
            }

            // The service builds the element that is stored from the temporary one. Afterwards
            // AtualizarElementos drops its type from the combo box, and AtualizarExemplo rebuilds
            // the temporary element for the next free type.
            var novoElemento = _servico.ObterEtiquetaElemento((EtiquetaElemento)BdPropriedadeTemporaria.DataContext);
            CadastroEtiqueta.Etiqueta.Elementos.Add(novoElemento);
            AtualizarElementos();
            AtualizarExemplo();
        }

        private void AtualizarElementos()
        {
            AtualizarElementosDisponiveisParaSelecionar();
            AtualizarGridDosElementos();
        }

        private void AtualizarElementosDisponiveisParaSelecionar()
        {
            var todosOsElementos = (EnumTipoDeElementoDeEtiqueta[])Enum.GetValues(typeof(EnumTipoDeElementoDeEtiqueta));
            // Offers only the types not yet used, so each type appears at most once per label. For
            // example, with types A, B and C and A already used, the list is B and C and index 0
            // selects B.
            CbElementosDaEtiqueta.ItemsSource = todosOsElementos.Where(x => !CadastroEtiqueta.Etiqueta.Elementos.Select(y => y.Tipo).ToList().Contains(x));
            CbElementosDaEtiqueta.SelectedIndex = 0;
        }

        private void AtualizarGridDosElementos()
        {
            // The grid gets a reversed copy, so the most recently added element is listed first
            // while the label's own list keeps its order.
            List<EtiquetaElemento> itensOrdenados = new List<EtiquetaElemento>(CadastroEtiqueta.Etiqueta.Elementos);
            itensOrdenados.Reverse();
            dataGridElementosDaEtiqueta.ItemsSource = itensOrdenados;
            dataGridElementosDaEtiqueta.Items.Refresh();            
        }


        private void Fechar()
        {
            Close();
        }

        private void BtExcluir_Click(object sender, RoutedEventArgs e)
        {
            // The button sits in a grid row, so its DataContext is that row's element. It is taken
            // out of the list and deactivated through the service.
            var etiquetaElemento = (EtiquetaElemento)((Button)sender).DataContext;
            CadastroEtiqueta.Etiqueta.Elementos.Remove(etiquetaElemento);
            _servico.DesativarElemento(etiquetaElemento);
            AtualizarElementos();
            AtualizarExemplo();
        }

        private void AtualizarExemploPagina_LostFocus(object sender, RoutedEventArgs e)
        {
            AtualizarPapelDeExemplo();
        }

        private void AtualizarExemploEtiqueta_LostFocus(object sender, RoutedEventArgs e)
        {
            AtualizarEtiquetaDeExemplo();
        }

        private void ValidacaoParaCamposDeNumeros_KeyDown(object sender, KeyEventArgs e)
        {
            TextBox txtSender = (TextBox)sender;
            Key keyPressionada = e.Key;

            // Digits, Enter and Tab pass through unchanged.
            if (ObterSeTeclaEhUmNumero(keyPressionada) || keyPressionada == Key.Return || keyPressionada == Key.Tab)
            {
#pragma warning disable GU0074
                e.Handled = false;
#pragma warning restore GU0074
                return;
            }

            // Any decimal-separator key inserts a single "." at the end of the text. For example,
            // "12" plus a comma becomes "12.", and a second comma is then blocked by the Contains
            // check.
            if (e.Key == Key.Decimal || e.Key == Key.OemComma || e.Key == Key.OemPeriod || e.Key == Key.AbntC2)
            {
                if (!txtSender.Text.Contains((@".")))
                {
                    e.Handled = true;
                    txtSender.Text += ".";
                    FocarNaCaixaDeTexto(txtSender);
                    return;
                }
            }

            // Every other key is blocked.
            e.Handled = true;
            return;
        }

        public bool ObterSeTeclaEhUmNumero(Key key)
        {
            // Accepts the numeric-pad range NumPad0 to NumPad9 and the main-row range D0 to D9;
            // the second test is the same as key <= Key.D9.
            return (key >= Key.NumPad0 && key <= Key.NumPad9) ||     // Teclado numerico
                   (key >= Key.D0 && !(key > Key.D9));             // Numeros principais
        }

        private void FocarNaCaixaDeTexto(TextBox caixaDeTexto)
        {
            caixaDeTexto.Focus();
            // Puts the caret after the text appended by the decimal handler.
            caixaDeTexto.Select(caixaDeTexto.Text.Length, 0);
        }

        private void TbSelecionarTodoTexto_GotFocus(object sender, RoutedEventArgs e)
        {
            var textBox = (TextBox)sender;
            // Selects the whole text on focus, so typing replaces the old value.
            if (!string.IsNullOrEmpty(textBox.Text))
            {
                textBox.SelectionStart = 0;
                textBox.SelectionLength = textBox.Text.Length;
            }
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // The close itself is never cancelled. Answering Yes only marks the window as saved,
            // and No leaves OperacaoCancelada true.
            if (OperacaoCancelada)
            {
                if (MessageBox.Show("Antes de sair, você deseja salvar?", "Atenção", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) == MessageBoxResult.Yes)
                {
                    OperacaoCancelada = false;
                }
            }
        }

        private void BtExpandir_Click(object sender, RoutedEventArgs e)
        {
            var elemento = ((EtiquetaElemento)((Button)sender).DataContext);
            // Toggles the row's expanded state; Refresh makes the grid re-read the changed flag.
            elemento.EstahExpandido = !elemento.EstahExpandido;
            dataGridElementosDaEtiqueta.Items.Refresh();
        }

        private void CbElementosDaEtiqueta_LostFocus(object sender, RoutedEventArgs e)
        {
            AtualizarExemplo();
        }
        private void AtualizarExemplo()
        {
            // The temporary element is rebuilt first so the preview reflects the current combo box
            // selection.
            CarregarPropriedadeTemporaria();
            AtualizarEtiquetaDeExemplo();
        }

        private void CbExibePropriedadeTemporaria_Click(object sender, RoutedEventArgs e)
        {
            AtualizarExemplo();
        }
    }
}
