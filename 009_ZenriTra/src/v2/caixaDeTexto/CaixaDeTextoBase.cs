/*
 * Extends TextBox with a corner radius, a title, a shortcut text and a required-field flag, all
 * dependency properties left for a style or template to present. The only logic is in the Atalho
 * getter, which normalizes the stored text.
 */
using System.Windows;
using System.Windows.Controls;

namespace ZenriTra.v2.caixaDeTexto
{
    public class CaixaDeTextoBase : TextBox
    {
        public static readonly DependencyProperty CornerRadiusProperty =
            DependencyProperty.Register("CornerRadius", typeof(CornerRadius), typeof(CaixaDeTextoBase), new UIPropertyMetadata(new CornerRadius()));


        public static readonly DependencyProperty TituloProperty =
            DependencyProperty.Register("Titulo", typeof(string), typeof(CaixaDeTextoBase), new UIPropertyMetadata(null));


        public static readonly DependencyProperty AtalhoProperty =
            DependencyProperty.Register("Atalho", typeof(string), typeof(CaixaDeTextoBase), new UIPropertyMetadata(null));

        public static readonly DependencyProperty CampoObrigatorioProperty =
            DependencyProperty.Register("CampoObrigatorio", typeof(bool), typeof(CaixaDeTextoBase), new UIPropertyMetadata(false));

        public CornerRadius CornerRadius
        {
            get => (CornerRadius)GetValue(CornerRadiusProperty);
            set => SetValue(CornerRadiusProperty, value);
        }

        public string Titulo
        {
            get => (string)GetValue(TituloProperty);
            set => SetValue(TituloProperty, value);
        }

        public string Atalho
        {
            // Trims and upper-cases the stored value on read, using the current culture, so "
            // ctrl+s " comes back as "CTRL+S", and null stays null through ?. . Bindings and
            // templates read the dependency property directly and bypass this getter, so they see
            // the raw text.
            get => ((string)GetValue(AtalhoProperty))?.Trim().ToUpper();
            set => SetValue(AtalhoProperty, value);
        }

        public bool CampoObrigatorio
        {
            get => (bool)GetValue(CampoObrigatorioProperty);
            set
            {
                SetValue(CampoObrigatorioProperty, value);
            }
        }

        public CaixaDeTextoBase()
        {
        }
    }
}
