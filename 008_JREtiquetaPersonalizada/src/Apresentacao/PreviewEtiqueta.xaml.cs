/*
 * Renders a label preview on a canvas, placing each element of a label entity at its pixel
 * position: barcode elements move and resize one barcode image, and every other element becomes a
 * text block showing its type name.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

using JR_EtiquetaPersonalizada.Dominio.Entidades;
using JR_EtiquetaPersonalizada.Dominio.Enumeraveis;

namespace JR_EtiquetaPersonalizada.Apresentacao
{
    /// <summary>
    /// Interaction logic for PreviewEtiqueta.xaml
    /// </summary>
    public partial class PreviewEtiqueta : UserControl
    {
        public PreviewEtiqueta()
        {
            InitializeComponent();
        }

        #region Métodos públicos
        public void AtualizarExemploDeEtiqueta(EtiquetaEntidade etiqueta)
        {
            // Elements are handled in list order, and null entries are skipped by the callee.
            etiqueta.Elementos.ForEach(x => AdicionarElementoAEtiquetaDeExemplo(x));
        }
        #endregion
        #region Métodos privados
        private void AdicionarElementoAEtiquetaDeExemplo(EtiquetaElemento x)
        {
            if (x == null)
            {
                return;
            }

            // The cast below assumes any element typed as a barcode is an EtiquetaCodigoDeBarras,
            // and throws InvalidCastException otherwise.
            if (x.Tipo == EnumTipoDeElementoDeEtiqueta.Código_De_Barras)
            {
                AdicionarEtiqueta((EtiquetaCodigoDeBarras)x);
                return;
            }

            AdicionarElementoDeTexto(x);
        }
        private void AdicionarEtiqueta(EtiquetaCodigoDeBarras x)
        {
            // There is only one image, so with several barcode elements the last one processed
            // sets its size and place.
            ImgCodigoDeBarras.Visibility = Visibility.Visible;
            ImgCodigoDeBarras.Width = x.Largura.Pixels;
            ImgCodigoDeBarras.Height = x.Altura.Pixels;
            Canvas.SetTop(ImgCodigoDeBarras, x.Posicao.Vertical.Pixels);
            Canvas.SetLeft(ImgCodigoDeBarras, x.Posicao.Horizontal.Pixels);
        }
        private void AdicionarElementoDeTexto(EtiquetaElemento x)
        {
            // The text is the enum name of the element type, not label content, and the -2 top
            // margin lifts it two pixels.
            TextBlock textBlock = new TextBlock()
            {
                Text = x.Tipo.ToString(),
                FontSize = x.TamanhoDaFonte,
                FontFamily = new FontFamily(x.NomeDaFonte.ToString()),
                Margin = new Thickness(0, -2, 0, 0),
                TextWrapping = x.HabilitadoQuebraDeLinha ? TextWrapping.Wrap : TextWrapping.NoWrap
            };

            // Temporary elements get a green foreground, while others keep the inherited brush.
            if (x.EhTemporario)
            {
                textBlock.Foreground = Brushes.Green;
            }

            Canvas.SetTop(textBlock, x.Posicao.Vertical.Pixels);
            Canvas.SetLeft(textBlock, x.Posicao.Horizontal.Pixels);

            CvExemploDeEtiqueta.Children.Add(textBlock);
        }
        #endregion
    }
}
