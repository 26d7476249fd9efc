namespace PAFECF_EnvioXML.View
{
    using System.Windows;
    using System.Windows.Controls;

    public partial class EnvioEstoque : Window
    {
        /// <summary>
        /// Variável atribuída no método construtor com o número de credenciamento, repassado para a tela EnviandoEstoque_Aguarde pelo método BotaoImprimir_Click
        /// </summary>
        string NumeroCredencimento;

        #region FUNÇÕES GERAIS

        /// <summary>
        /// Método construtor
        /// </summary>
        /// <param name="numeroCredencimento"></param>
        public EnvioEstoque(string numeroCredencimento)
        {
            this.InitializeComponent();
            
            // Define a data como o último dia do mês anterior
            System.DateTime mesAnterior = System.DateTime.Today.AddMonths(-1);
            // Example: on 15 March 2024 the default is 29 February 2024, because DaysInMonth
            // accounts for leap years.
            DataFinal.SelectedDate = new System.DateTime(mesAnterior.Year, mesAnterior.Month, System.DateTime.DaysInMonth(mesAnterior.Year, mesAnterior.Month));

            NumeroCredencimento = numeroCredencimento;
        }

        #endregion

        #region FUNÇÕES DE CLIQUE

        // Abre a tela de envio do estoque da data selecionada
        private void BotaoImprimir_Click(object sender, RoutedEventArgs e)
        {
            // The date is the one the picker parsed; with none (field cleared or unreadable) the user
            // is told, and nothing is sent.
            if (DataFinal.SelectedDate == null)
            {
                MessageBox.Show("Informe uma data válida.", "Atenção!", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return;
            }
            EnviandoEstoque_Aguarde envio = new EnviandoEstoque_Aguarde(DataFinal.SelectedDate.Value, NumeroCredencimento);
            Activate();
            Topmost = false;
            envio.Show();
            // This window closes right after the wait window opens; the send itself continues in
            // EnviandoEstoque_Aguarde.
            Close();
        }
        #endregion
    }
}
