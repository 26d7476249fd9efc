namespace PAFECF_EnvioXML.View
{
    using BancoDeDados.POCO;
    using System.IO;
    using System.Windows;

    /// <summary>
    /// Classe que contém a tela onde são mostradas as pendências do desenvolvedor do PAF-ECF
    /// </summary>
    public partial class PendenciasContribuinte : Window
    {
        #region VARIÁVEIS

        /// <summary>
        /// Uses the process working directory, while the send screens use the application base
        /// directory; the two can differ.
        /// </summary>
        private EnvioDeArquivosXML.ConsultaPendencia _Consulta = new EnvioDeArquivosXML.ConsultaPendencia(Directory.GetCurrentDirectory());
        #endregion

        #region FUNÇÕES GERAIS
        /// <summary>
        /// Método contrutor
        /// </summary>                                                                                                      
        public PendenciasContribuinte()
        {
            this.InitializeComponent();

            // Consulta as pendências do desenvolvedor
            System.Collections.Generic.List<ConsultaPendenciasDesenvolvedor> consulta = _Consulta.ConsultarPendenciasDesenvolvedorPafEcf("11222333000181");

            // Adiciona as pendencias na tela
            DataGrid.ItemsSource = consulta;            
        }

        
        #endregion

        private void ListView_Loaded(object sender, RoutedEventArgs e)
        {

        }
    }
}
