namespace PAFECF_EnvioXML.View
{
    using BancoDeDados;
    using BancoDeDados.POCO;
    using System.Collections.Generic;
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// Classe para listar as reduções Z salvas no banco de dados pendentes de envio ou de consulta
    /// </summary>
    public partial class EnvioRZ : Window
    {
        IList<Reg02> _notaPendentes;

        private string SerieImpressora;

        private string mNumeroCredencimento;

        private bool EnviaRZ;

        private string mConexao;

        /// <summary>
        /// Método construtor
        /// </summary>
        public EnvioRZ(string serieImpressora, string numeroCredencimento, bool enviaRZ, string conexao)
        {
            this.InitializeComponent();

            SerieImpressora = serieImpressora;


            mNumeroCredencimento = numeroCredencimento;

            EnviaRZ = enviaRZ;

            mConexao = conexao;

            CarregaNotas();

            if (enviaRZ) Janela.Title = "ENVIO DE REDUÇÃO Z";
            else Janela.Title = "CONSULTA DE REDUÇÃO Z";


        }

        /// <summary>
        /// Método para gerar a lista de reduções Z pendentes
        /// </summary>
        public void CarregaNotas()
        {
            ECF_Banco banco = new ECF_Banco();

            // No envio traz as reduções sem protocolo; na consulta, as que ainda não foram processadas com sucesso
            string serie = (SerieImpressora ?? string.Empty).Replace("'", "''");

            // Only reductions dated from ObterDataDeInicioDoBlocoX onward are listed; the selection
            // orders them by date, so the windows open in that order.
            if (EnviaRZ)
                _notaPendentes = banco.Reg02_SelecaoRegistro(string.Format("WHERE protocolo = ''  AND SerieImpressora = '{0}' AND DataMov >= '{1}'",
                serie, banco.ObterDataDeInicioDoBlocoX().ToString("yyyy-MM-dd")));
            else
                _notaPendentes = banco.Reg02_SelecaoRegistro(string.Format(" WHERE SituacaoProcessamentoCodigo <> 1 AND SerieImpressora = '{0}' AND DataMov >= '{1}'",
                serie, banco.ObterDataDeInicioDoBlocoX().ToString("yyyy-MM-dd")));

            // Insere a consulta na DataGrid
            DataGridPrincipal.ItemsSource = _notaPendentes;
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

        #region FUNÇÃO CLIQUES

        private void EnviaPendentes_Click(object sender, RoutedEventArgs e)
        {
            Topmost = false;

            // Percorre a lista de reduções pendentes
            foreach (Reg02 registro in _notaPendentes)
            {
                // erro is passed as true, so each wait window shows its result even when no error
                // was reported.
                EnviandoRZ_Aguarde envia = new EnviandoRZ_Aguarde(registro.SerieImpressora, registro.CRZ, mNumeroCredencimento, EnviaRZ, mConexao, true);

                envia.Show();

            }

            Close();
        }

        #endregion
    }
}
