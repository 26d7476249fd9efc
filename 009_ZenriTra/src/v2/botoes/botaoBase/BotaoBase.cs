/*
 * Extends the standard WPF button with four dependency properties: an image source, a main and a
 * secondary brush, and a corner radius. Nothing in the class reads them, so they change the look
 * only through a style or template that binds to them. Being dependency properties, they accept
 * bindings, styles and animations.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ZenriTra.v2.botoes.botaoBase
{
    public class BotaoBase : Button
    {
        /// <summary>
        /// The null default means the button carries no image until one is set or bound.
        /// </summary>
        public static readonly DependencyProperty ImagemProperty =
            DependencyProperty.Register("Imagem", typeof(ImageSource), typeof(BotaoBase), new UIPropertyMetadata(null));

        public ImageSource Imagem
        {
            get => (ImageSource)GetValue(ImagemProperty);
            set => SetValue(ImagemProperty, value);
        }

        public static readonly DependencyProperty CorPrincipalProperty =
            DependencyProperty.Register("CorPrincipal", typeof(Brush), typeof(BotaoBase), new UIPropertyMetadata(null));

        public Brush CorPrincipal
        {
            get => (Brush)GetValue(CorPrincipalProperty);
            set => SetValue(CorPrincipalProperty, value);
        }

        public static readonly DependencyProperty CorSecundariaProperty =
            DependencyProperty.Register("CorSecundaria", typeof(Brush), typeof(BotaoBase), new UIPropertyMetadata(null));

        public Brush CorSecundaria
        {
            get => (Brush)GetValue(CorSecundariaProperty);
            set => SetValue(CorSecundariaProperty, value);
        }

        /// <summary>
        /// The default CornerRadius() has all four corners at 0, so corners stay square until a
        /// value is set.
        /// </summary>
        public static readonly DependencyProperty CornerRadiusProperty =
            DependencyProperty.Register("CornerRadius", typeof(CornerRadius), typeof(BotaoBase), new UIPropertyMetadata(new CornerRadius()));

        public CornerRadius CornerRadius
        {
            get { return (CornerRadius)GetValue(CornerRadiusProperty); }
            set { SetValue(CornerRadiusProperty, value); }
        }
    }
}
