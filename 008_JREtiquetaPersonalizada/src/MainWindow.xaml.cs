/*
 * Main WPF window that lists the custom label registrations in a grid, filtered by the
 * registration status chosen in a combo box and by the text typed in the name box. Every read and
 * write goes through the service passed to the constructor. Almost every action reloads the grid
 * from that service afterwards through AtualizarGridPrincipal. Delete, reactivate and send act on
 * every row whose Selecionado flag is set, not on the clicked row. Exceptions in most handlers are
 * handed to the TratarErro extension instead of escaping the event.
 */
using JR_EtiquetaPersonalizada.Apresentacao;
using JR_EtiquetaPersonalizada.Dominio.Entidades;
using JR_EtiquetaPersonalizada.Dominio.Enumeraveis;
using JR_EtiquetaPersonalizada.Dominio.Filtros;
using JR_EtiquetaPersonalizada.Servico;
using JR_EtiquetaPersonalizada.Util;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace JR_EtiquetaPersonalizada
{
    /// <summary>
    /// Interação lógica para MainWindow.xam
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Supplied by the constructor, used by every handler and also handed to each registration
        /// dialog this window opens.
        /// </summary>
        private readonly EtiquetaPersonalizadaServico _servico;

        public MainWindow(EtiquetaPersonalizadaServico servico)
        {
            InitializeComponent();
            this._servico = servico;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Appends the entry assembly's version to whatever title the XAML set.
            Title += $" {System.Reflection.Assembly.GetEntryAssembly().GetName().Version}";
            // The combo gets every value of the enum, and index 0 is selected before the first
            // reload, because AtualizarGridPrincipal casts SelectedItem and needs it set.
            CbEstatusDoCadastro.ItemsSource = (EnumEstatusDoCadastro[])Enum.GetValues(typeof(EnumEstatusDoCadastro));
            CbEstatusDoCadastro.SelectedIndex = 0;

            AtualizarGridPrincipal();
        }

        private void BtNovo_Click(object sender, RoutedEventArgs e)
        {
            TelaDeCadastroDeEtiqueta telaDeCadastroDeEtiqueta = new TelaDeCadastroDeEtiqueta(_servico);
            telaDeCadastroDeEtiqueta.ShowDialog();

            // If the dialog was closed without confirming, nothing is saved and the grid stays as
            // it was.
            if (telaDeCadastroDeEtiqueta.OperacaoCancelada)
                return;

            // Only this path sets EhNovo before saving; the edit path saves the returned
            // registration without touching it.
            telaDeCadastroDeEtiqueta.CadastroEtiqueta.EhNovo = true;

            _servico.SalvarCadastroDeEtiqueta(telaDeCadastroDeEtiqueta.CadastroEtiqueta);

            AtualizarGridPrincipal();
        }

        private void BtEditar_Click(object sender, RoutedEventArgs e)
        {
            // The button lives inside a grid row, so its DataContext is that row's registration,
            // which is cast when it is handed to the dialog.
            object item = ((Button)sender).DataContext;

            if (item != null)
            {
                TelaDeCadastroDeEtiqueta telaDeCadastroDeEtiqueta = new TelaDeCadastroDeEtiqueta(_servico, (CadastroDeEtiquetaPersonalizada)item);
                telaDeCadastroDeEtiqueta.ShowDialog();

                if (telaDeCadastroDeEtiqueta.OperacaoCancelada)
                    return;

                _servico.SalvarCadastroDeEtiqueta(telaDeCadastroDeEtiqueta.CadastroEtiqueta);

                AtualizarGridPrincipal();
            }
        }

        private void BtExcluir_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Deactivates every row marked Selecionado in the current grid list and saves each
                // one; with nothing marked, nothing changes.
                _servico.DefinirEstatusDoCadastroDeEtiquetas(dataGridPrincipal.ItemsSource, false);

                AtualizarGridPrincipal();
            }
            catch (Exception ex)
            {
                ex.TratarErro();
            }
        }

        private void BtReativar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Same pass as deletion but with true, so the marked rows become active again.
                _servico.DefinirEstatusDoCadastroDeEtiquetas(dataGridPrincipal.ItemsSource, true);

                AtualizarGridPrincipal();
            }
            catch (Exception ex)
            {
                ex.TratarErro();
            }
        }

        private void AtualizarGridPrincipal()
        {
            try
            {
                // The filter takes the combo's status and the name text. ToList keeps a List in
                // the grid, which the service later casts back to
                // IEnumerable<CadastroDeEtiquetaPersonalizada>.
                dataGridPrincipal.ItemsSource = _servico.ObterListaDeEtiquetas(
                    new FiltroDeEtiquetaElemento((EnumEstatusDoCadastro)CbEstatusDoCadastro.SelectedItem, TbNome.Text)
                    ).ToList();
                // Clearing the box after a reload raises the Unchecked handler only if it was
                // checked. That handler then sets Selecionado to false on every row of the new
                // list.
                CbSelecionarTodos.IsChecked = false;
            }
            catch (Exception ex)
            {
                ex.TratarErro();
            }
        }

        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            // Escape closes the window from anywhere in it.
            if (e.Key == Key.Escape)
                Fechar();
        }

        private void Fechar() =>
            Close();

        private void CbSelecionarTodos_Checked(object sender, RoutedEventArgs e)
        {
            try
            {
                MarcarListaDeEtiquetas();
            }
            catch (Exception ex)
            {
                ex.TratarErro();
            }
        }

        private void CbSelecionarTodos_Unchecked(object sender, RoutedEventArgs e) =>
            MarcarListaDeEtiquetas();

        /// <summary>
        /// Replaces ItemsSource with the list the service returns. The grid then shows every row
        /// with Selecionado equal to the checkbox state.
        /// </summary>
        private void MarcarListaDeEtiquetas() =>
            dataGridPrincipal.ItemsSource = _servico.MarcarTodaAListaDeEtiquetas(dataGridPrincipal.ItemsSource, CbSelecionarTodos.IsChecked.Value);

        /// <summary>
        /// Refreshes when the combo loses focus, not when its selection changes.
        /// </summary>
        private void CbEstatusDoCadastro_LostFocus(object sender, RoutedEventArgs e) =>
            AtualizarGridPrincipal();

        /// <summary>
        /// Every keystroke in the name box runs a new query.
        /// </summary>
        private void TbNome_TextChanged(object sender, TextChangedEventArgs e) =>
            AtualizarGridPrincipal();

        private void BtCarregar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Pulls the list from the server and stores it locally. The grid is then reloaded
                // so the downloaded registrations show up.
                _servico.BaixarListaDeCadastroDeEtiquetas();

                AtualizarGridPrincipal();
            }
            catch (Exception ex)
            {
                ex.TratarErro();
            }
        }

        private void BtEnviar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Sends only the rows marked Selecionado. The grid is not reloaded afterwards.
                _servico.EnviarListaDeCadastroDeEtiquetas(dataGridPrincipal.ItemsSource);
            }
            catch (Exception ex)
            {
                ex.TratarErro();
            }
        }
    }
}
