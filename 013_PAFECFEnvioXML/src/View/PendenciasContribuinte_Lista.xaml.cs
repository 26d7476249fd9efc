/*
 * Queries the contributor's pendencies for ie once, through ConsultaPendencia using the current
 * directory. It shows either the Reducoes or the Estoques of the result in the single list
 * ListaReducaoZ, depending on which option is checked. Reductions are loaded first.
 */
namespace PAFECF_EnvioXML.View
{
    using EnvioDeArquivosXML;
    using System.IO;
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// Classe para listar as pendências do contribuinte obtidas pela consulta de pendências
    /// </summary>
    public partial class PendenciasContribuinte_Lista : Window
    {
        #region variaveis

        private string _Ie;

        /// <summary>
        /// The empty instance is replaced in the constructor by the query result.
        /// </summary>
        private BancoDeDados.POCO.PendenciasContribuinte _pendecia = new BancoDeDados.POCO.PendenciasContribuinte();

        #endregion meth construt
        public PendenciasContribuinte_Lista(string ie)
        {
            this.InitializeComponent();

            _Ie = ie;

            ConsultaPendencia consulta = new ConsultaPendencia(Directory.GetCurrentDirectory());

            // The result is kept so that the check handlers can switch lists without querying
            // again.
            _pendecia = consulta.ConsultaPendenciasContribuinte(ie);

            CarregaRZ();
        }

        #region metodos

        private void CarregaRZ()
        {
            // When a collection is null, the list keeps whatever it was showing before, so
            // switching to an empty category leaves the previous items in view.
            if (_pendecia.Reducoes != null)
            {
                ListaReducaoZ.ItemsSource = _pendecia.Reducoes;
            }
        }
        #endregion

        #region eventos
        private void ReducoesZ_Checked(object sender, RoutedEventArgs e)
        {
            CarregaRZ();
        }

        private void Estoque_Checked(object sender, RoutedEventArgs e)
        {
            if (_pendecia.Estoques != null)
            {
                ListaReducaoZ.ItemsSource = _pendecia.Estoques;
            }
        }
        #endregion
    }
}
