namespace PAFECF_EnvioXML.View {
    using BancoDeDados;
    using BancoDeDados.POCO;
    using System.Collections.Generic;
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// Classe para listar os envios de estoque salvos no banco de dados que ainda não possuem protocolo
    /// </summary>
    public partial class EnvioEstoque_Pendente : Window
    {
        IList<RetornoEnvioXML> _notaPendentes;

        private string mNumeroCredencimento;

        /// <summary>
        /// Método construtor
        /// </summary>
        public EnvioEstoque_Pendente(string NumeroCredencimento)
        {
            this.InitializeComponent();
            mNumeroCredencimento = NumeroCredencimento;

            CarregaNotas();
        }

        /// <summary>
        /// Método para gerar a lista de envios pendentes
        /// </summary>
        public void CarregaNotas()
        {
            RALTERO_Banco banco = new RALTERO_Banco();

            // Gera consulta que traz somente os registros sem protocolo
            _notaPendentes = banco.Produto_SelecaoEnvioEstoqueXML(" WHERE protocolo = '' ");

            // Insere a consulta na DataGrid
            DataGridPrincipal.ItemsSource = _notaPendentes;
        }

        #region FUNÇÃO CLIQUES

        /// <summary>
        /// If the list is empty, no window opens and this screen just closes.
        /// </summary>
        private void EnviaPendentes_Click(object sender, RoutedEventArgs e)
        {
            Topmost = false;

            // Percorre a lista de envios pendentes
            foreach (RetornoEnvioXML registro in _notaPendentes)
            {
                EnviandoEstoque_Aguarde envia = new EnviandoEstoque_Aguarde(registro.DataReferencia, mNumeroCredencimento);

                envia.Show();

            }

            Close();
        }

        /// <summary>
        /// Função do botão para retornar para janela anterior
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void BotaoVoltar_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }


        private void DataGridPrincipal_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            
        }

        

        #endregion
    }
}
