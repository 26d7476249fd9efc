/*
 * Window listing Reg02 records that have a protocol, filtered by a date range, a processing-status
 * choice and, optionally, one printer serial. CarregaNotas builds the WHERE clause from the
 * controls and refreshes the grid; it runs on construction and whenever the mouse leaves the
 * status list. VerificarEstado_Click opens one non-modal RZ progress window for each listed record
 * and then reloads the list.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;

namespace PAFECF_EnvioXML.View
{
    /// <summary>
    /// Interaction logic for ConsultaRZ.xaml
    /// </summary>
    public partial class ConsultaRZ : Window
    {


        /// <summary>
        /// Holds the last loaded result. It starts empty, so VerificarEstado_Click does nothing
        /// before a load, and it keeps its earlier rows when a load is rejected or no status
        /// matches.
        /// </summary>
        private IList<BancoDeDados.POCO.Reg02> _notaPendentes = new List<BancoDeDados.POCO.Reg02>();
        string SerieImpressora;
        string mNumeroCredencimento;
        string mConexao;

        public ConsultaRZ(string serieImpressora, string numeroCredencimento, string conexao)
        {
            this.InitializeComponent();
            // Defaults the range to the whole current month; in a 30-day month that is day 1 to
            // day 30.
            DataInicial.SelectedDate = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
            DataFinal.SelectedDate = new DateTime(DateTime.Today.Year, DateTime.Today.Month, DateTime.DaysInMonth(DateTime.Today.Year, DateTime.Today.Month));
            SerieImpressora = serieImpressora;
            mNumeroCredencimento = numeroCredencimento;
            mConexao = conexao;
            CarregaNotas();
        }

        /// <summary>
        /// Same as the first constructor, except that the range is parsed from strings in the
        /// current culture and the status is selected by list index.
        /// </summary>
        public ConsultaRZ(string serieImpressora, string numeroCredencimento, string conexao, string dataInicial, string dataFinal, int situacao)
        {
            this.InitializeComponent();
            DataInicial.SelectedDate = Convert.ToDateTime(dataInicial);
            DataFinal.SelectedDate = Convert.ToDateTime(dataFinal);
            SituacaoLista.SelectedIndex = situacao;
            SerieImpressora = serieImpressora;
            mNumeroCredencimento = numeroCredencimento;
            mConexao = conexao;
            CarregaNotas();
        }

        public void CarregaNotas()
        {
            var banco = new BancoDeDados.ECF_Banco();
            String sSerieImpressora = "";

            // A cleared or unreadable date, like an inverted range, leaves the grid with its
            // previous data.
            if (DataInicial.SelectedDate == null || DataFinal.SelectedDate == null)
            {
                System.Windows.MessageBox.Show("Informe a data inicial e a final!", "Data inválida", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return;
            }
            // Compares the parsed control texts, so an inverted range is reported before any query
            // runs.
            if (Convert.ToDateTime(DataInicial.Text) > Convert.ToDateTime(DataFinal.Text))
            {
                System.Windows.MessageBox.Show("Data inicial maior que a data final!", "Data inválida", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return;
            }

            // An empty serial leaves this filter out; any single quote is doubled so it stays
            // inside the SQL literal.
            if (SerieImpressora != "")
            {
                sSerieImpressora = " AND SerieImpressora = '" + (SerieImpressora ?? "").Replace("'", "''") + "'";
            }

            // The three branches differ only in SituacaoProcessamentoCodigo (0, 1 or 2).
            // SelectedValue is compared by reference with the Situacao_ items, and when none
            // matches, no query runs.
            if (SituacaoLista.SelectedValue == Situacao_0)
                _notaPendentes = banco.Reg02_SelecaoRegistro(" WHERE protocolo <> '' AND SituacaoProcessamentoCodigo = 0 AND DataMov BETWEEN '" + Convert.ToDateTime(DataInicial.Text).ToString("yyyy-MM-dd") + "' AND '" + Convert.ToDateTime(DataFinal.Text).ToString("yyyy-MM-dd") + "' " + sSerieImpressora);
            else if (SituacaoLista.SelectedValue == Situacao_1)
                _notaPendentes = banco.Reg02_SelecaoRegistro(" WHERE protocolo <> '' AND SituacaoProcessamentoCodigo = 1 AND DataMov BETWEEN '" + Convert.ToDateTime(DataInicial.Text).ToString("yyyy-MM-dd") + "' AND '" + Convert.ToDateTime(DataFinal.Text).ToString("yyyy-MM-dd") + "' " + sSerieImpressora);
            else if (SituacaoLista.SelectedValue == Situacao_2)
                _notaPendentes = banco.Reg02_SelecaoRegistro(" WHERE protocolo <> '' AND SituacaoProcessamentoCodigo = 2 AND DataMov BETWEEN '" + Convert.ToDateTime(DataInicial.Text).ToString("yyyy-MM-dd") + "' AND '" + Convert.ToDateTime(DataFinal.Text).ToString("yyyy-MM-dd") + "' " + sSerieImpressora);

            DataGridPrincipal.ItemsSource = _notaPendentes;
        }

        private void BotaoVoltar_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void VerificarEstado_Click(object sender, RoutedEventArgs e)
        {
            Topmost = false;

            foreach (BancoDeDados.POCO.Reg02 item in _notaPendentes)
            {
                Boolean _return;

                // The fourth constructor argument is true only while status 2 is selected; the
                // last argument is always false here.
                if (SituacaoLista.SelectedValue == Situacao_2)
                    _return = true;
                else
                    _return = false;

                EnviandoRZ_Aguarde eaRZ = new EnviandoRZ_Aguarde(item.SerieImpressora, item.CRZ, mNumeroCredencimento, _return, mConexao, false);

                // Show is non-modal, so every window opens at once and the reload below runs
                // without waiting for them.
                eaRZ.Show();
            }
                


            CarregaNotas();
        }

        private void SituacaoLista_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
            // Reloads the grid each time the pointer leaves the status list.
            CarregaNotas();
        }
    }
}
