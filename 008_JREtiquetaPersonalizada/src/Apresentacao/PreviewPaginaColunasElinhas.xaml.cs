/*
 * Sizes the control to the paper and fills the grid with one gray placeholder per label slot,
 * giving a rows-by-columns layout preview. AtualizarPagina runs on Loaded and can be called again
 * after the paper changes, because it rebuilds the grid's children from scratch each time.
 */
namespace JR_EtiquetaPersonalizada.Apresentacao
{
    using JR_EtiquetaPersonalizada.Dominio.Entidades;

    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media;

    public partial class PreviewPaginaColunasElinhas : UserControl
    {
        private readonly EtiquetaPapel _papel;
        public PreviewPaginaColunasElinhas(EtiquetaPapel papel)
        {
            InitializeComponent();
            _papel = papel;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            AtualizarPagina();
        }

        public void AtualizarPagina()
        {
            this.Height = _papel.ObterAlturaDoPapel();
            this.Width = _papel.ObterLarguraDoPapel();
            GridDeExibicao.Columns = _papel.QuantidadeDeColunas;
            GridDeExibicao.Rows = _papel.QuantidadeDeLinhas;
            // Clearing first keeps repeated calls from stacking placeholders, so a 3-row by
            // 2-column paper always ends with exactly 6 borders.
            GridDeExibicao.Children.Clear();

            int quantidadeDeEtiquetas = _papel.QuantidadeDeLinhas * _papel.QuantidadeDeColunas;
            for(int i = 0; i < quantidadeDeEtiquetas; ++i)
                GridDeExibicao.Children.Add(ObterExemploDeEtiqueta());
        }

        /// <summary>
        /// Each placeholder takes an equal share of the paper, for example 800 px wide over 4
        /// columns gives 200 px, plus a 2 px margin on every side.
        /// </summary>
        private Border ObterExemploDeEtiqueta()
        {
            return new Border()
            {
                Background = Brushes.Gray,
                Margin = new Thickness(2),
                Width = _papel.ObterLarguraDoPapel() / _papel.QuantidadeDeColunas,
                Height = _papel.ObterAlturaDoPapel() / _papel.QuantidadeDeLinhas,
            };
        }
    }
}
