using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Configuracao.Dominio;
using System.Windows;

namespace JRUtilitariosDeInstalacao.Subdominio.RALTERO.Configuracao.Apresentacao
{
    /// <summary>
    /// Asks which helper programs go with the RALTERO install; Avancar turns true only through
    /// Avançar, and ConfiguracaoInstalacao then holds the choices.
    /// </summary>
    public partial class TelaOpcoesInstalcaoRALTERO : Window
    {
        public bool Avancar;
        public ConfiguracaoInstalacaoRALTERO ConfiguracaoInstalacao { get; private set; }

        public TelaOpcoesInstalcaoRALTERO()
        {
            InitializeComponent();
        }

        /// <summary>
        /// A station uses the server's MySQL, so it is not offered there.
        /// </summary>
        private void cbEstacao_Alterado(object sender, RoutedEventArgs e)
        {
            cbMysql.IsEnabled = cbEstacao.IsChecked != true;
            if (cbEstacao.IsChecked == true)
                cbMysql.IsChecked = false;
        }

        private void btAvancar_Click(object sender, RoutedEventArgs e)
        {
            ConfiguracaoInstalacao = new ConfiguracaoInstalacaoRALTERO(cbMysql.IsChecked == true, cbHeidiSql.IsChecked == true,
                cbDoro.IsChecked == true, cbAnydesk.IsChecked == true, cbEstacao.IsChecked == true);
            Avancar = true;
            Close();
        }

        private void btCancelar_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
