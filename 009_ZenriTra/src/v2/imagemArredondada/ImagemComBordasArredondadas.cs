/*
 * Defines a lookless control that holds an image, its stretch mode and a corner radius. It draws
 * nothing by itself, so its appearance comes from the default style that WPF finds through the key
 * set in the static constructor.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ZenriTra.v2.imagemArredondada
{
    public class ImagemComBordasArredondadas : Control
    {
        public static readonly DependencyProperty CornerRadiusProperty =
            DependencyProperty.Register("CornerRadius", typeof(CornerRadius), typeof(ImagemComBordasArredondadas), new UIPropertyMetadata(new CornerRadius()));

        public static readonly DependencyProperty ImagemProperty =
            DependencyProperty.Register("Imagem", typeof(ImageSource), typeof(ImagemComBordasArredondadas), new UIPropertyMetadata(null));

        /// <summary>
        /// Defaults to Uniform when no value is given.
        /// </summary>
        public static readonly DependencyProperty StretchProperty =
            DependencyProperty.Register("Stretch", typeof(Stretch), typeof(ImagemComBordasArredondadas), new UIPropertyMetadata(Stretch.Uniform));

        public CornerRadius CornerRadius
        {
            get => (CornerRadius)GetValue(CornerRadiusProperty);
            set => SetValue(CornerRadiusProperty, value);
        }

        public ImageSource Imagem
        {
            get => (ImageSource)GetValue(ImagemProperty);
            set => SetValue(ImagemProperty, value);
        }

        public Stretch Stretch
        {
            get => (Stretch)GetValue(StretchProperty);
            set => SetValue(StretchProperty, value);
        }

        /// <summary>
        /// Overriding the default style key makes WPF look up a theme style keyed by this type
        /// instead of by Control. If no such style exists, the control has no template and shows
        /// nothing.
        /// </summary>
        static ImagemComBordasArredondadas()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ImagemComBordasArredondadas),
                new FrameworkPropertyMetadata(typeof(ImagemComBordasArredondadas)));
        }
    }
}
