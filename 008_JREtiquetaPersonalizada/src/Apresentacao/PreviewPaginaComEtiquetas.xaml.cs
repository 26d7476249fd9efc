/*
 * Draws the first four labels of a sheet on a canvas so the user can check spacing. The main label
 * sits at the paper's starting position. Label 2 shares its top with a left taken from the
 * next-label position, label 3 shares its left with a top taken from that position, and label 4
 * takes both. The registration is also the DataContext, so XAML bindings read the same object that
 * AtualizarPreview reads on Loaded or when it is called again.
 */
namespace JR_EtiquetaPersonalizada.Apresentacao
{
    using JR_EtiquetaPersonalizada.Dominio.Entidades;

    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;

    public partial class PreviewPaginaComEtiquetas : UserControl
    {
        private readonly CadastroDeEtiquetaPersonalizada _cadastro;
        public PreviewPaginaComEtiquetas(CadastroDeEtiquetaPersonalizada cadastro)
        {
            InitializeComponent();
            _cadastro = cadastro;
            this.DataContext = cadastro;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            AtualizarPreview();
        }

        public void AtualizarPreview()
        {
            AtualizarPreviewEtiquetaPrincipal();
            // With a start of (top 10, left 20) and a next position of (top 110, left 220), the
            // three extra labels land at (10, 220), (110, 20) and (110, 220).
            DefinirPosicaoDeEtiquetaDeExemplo(PvEtiqueta2, _cadastro.Papel.PosicaoInicial.Vertical.Pixels, _cadastro.PosicaoProximaEtiqueta.Horizontal.Pixels);
            DefinirPosicaoDeEtiquetaDeExemplo(PvEtiqueta3, _cadastro.PosicaoProximaEtiqueta.Vertical.Pixels, _cadastro.Papel.PosicaoInicial.Horizontal.Pixels);
            DefinirPosicaoDeEtiquetaDeExemplo(PvEtiqueta4, _cadastro.PosicaoProximaEtiqueta.Vertical.Pixels, _cadastro.PosicaoProximaEtiqueta.Horizontal.Pixels);
        }

        /// <summary>
        /// Only the main label gets its width, height and margin from the label definition here,
        /// while the other three are only moved.
        /// </summary>
        private void AtualizarPreviewEtiquetaPrincipal()
        {
            DefinirPosicaoDeEtiquetaDeExemplo(PvEtiquetaPrincipal, _cadastro.Papel.PosicaoInicial.Vertical.Pixels, _cadastro.Papel.PosicaoInicial.Horizontal.Pixels);
            PvEtiquetaPrincipal.Width = _cadastro.Etiqueta.Largura.Pixels;
            PvEtiquetaPrincipal.Height = _cadastro.Etiqueta.Altura.Pixels;
            PvEtiquetaPrincipal.Margin = _cadastro.Etiqueta.Margem.ObterMargemParaExibicao();

            // All four previews receive the same label, so each example shows identical content.
            AtualizarExemplosDeEtiqueta();
        }

        private void AtualizarExemplosDeEtiqueta()
        {
            PvEtiquetaPrincipal.AtualizarExemploDeEtiqueta(_cadastro.Etiqueta);
            PvEtiqueta2.AtualizarExemploDeEtiqueta(_cadastro.Etiqueta);
            PvEtiqueta3.AtualizarExemploDeEtiqueta(_cadastro.Etiqueta);
            PvEtiqueta4.AtualizarExemploDeEtiqueta(_cadastro.Etiqueta);
        }

        /// <summary>
        /// Topo is the vertical and esquerda the horizontal pixel offset, and these attached values
        /// only take effect while the element is inside a Canvas.
        /// </summary>
        private void DefinirPosicaoDeEtiquetaDeExemplo(PreviewEtiqueta etiqueta, int topo, int esquerda)
        {
            Canvas.SetTop(etiqueta, topo);
            Canvas.SetLeft(etiqueta, esquerda);
        }
    }
}
