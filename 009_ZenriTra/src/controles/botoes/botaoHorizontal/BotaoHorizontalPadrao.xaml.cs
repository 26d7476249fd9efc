/*
 * A reusable WPF button control that carries an image, a main and a secondary text, and two
 * brushes as dependency properties, so a host can set or bind them. Clicks on the inner button are
 * re-raised as this control's own Click event. The Focus call passes keyboard focus to that inner
 * button.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ZenriTra.controles.botoes.botaoHorizontal
{
    public partial class BotaoHorizontalPadrao : UserControl
    {
        #region "Dependency Properties"

        /// <summary>
        /// Each of the five properties registers with a null default and no change callback. The
        /// getter only casts the stored value, so an unset property reads back as null.
        /// </summary>
        public static readonly DependencyProperty ImagemProperty = DependencyProperty.Register("Imagem", typeof(ImageSource), typeof(BotaoHorizontalPadrao), new UIPropertyMetadata(null));
        public ImageSource Imagem
        {
            get { return (ImageSource)GetValue(ImagemProperty); }
            set { SetValue(ImagemProperty, value); }
        }

        public static readonly DependencyProperty TextoPrincipalProperty = DependencyProperty.Register("TextoPrincipal", typeof(string), typeof(BotaoHorizontalPadrao), new UIPropertyMetadata(null));
        public string TextoPrincipal
        {
            get { return (string)GetValue(TextoPrincipalProperty); }
            set { SetValue(TextoPrincipalProperty, value); }
        }

        public static readonly DependencyProperty TextoSecundarioProperty = DependencyProperty.Register("TextoSecundario", typeof(string), typeof(BotaoHorizontalPadrao), new UIPropertyMetadata(null));
        public string TextoSecundario
        {
            get { return (string)GetValue(TextoSecundarioProperty); }
            set { SetValue(TextoSecundarioProperty, value); }
        }

        public static readonly DependencyProperty CorPrincipalProperty = DependencyProperty.Register("CorPrincipal", typeof(SolidColorBrush), typeof(BotaoHorizontalPadrao), new UIPropertyMetadata(null));
        public SolidColorBrush CorPrincipal
        {
            get { return (SolidColorBrush)GetValue(CorPrincipalProperty); }
            set { SetValue(CorPrincipalProperty, value); }
        }

        public static readonly DependencyProperty CorSecundariaProperty = DependencyProperty.Register("CorSecundaria", typeof(SolidColorBrush), typeof(BotaoHorizontalPadrao), new UIPropertyMetadata(null));
        public SolidColorBrush CorSecundaria
        {
            get { return (SolidColorBrush)GetValue(CorSecundariaProperty); }
            set { SetValue(CorSecundariaProperty, value); }
        }

        #endregion

        #region "Construtores"

        public BotaoHorizontalPadrao()
        {
            // This must run first: it builds the inner button that Button_Click and Focus depend
            // on.
            InitializeComponent();
        }

        #endregion

        #region "Controles e Códigos dos gatilhos"

        public event RoutedEventHandler Click;

        /// <summary>
        /// Skips raising when nothing is subscribed. The sender becomes this control rather than
        /// the inner button, while the original event args are passed on unchanged.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if (Click != null)
            {
                Click(this, e);
            }
        }

        #endregion

        #region "Métodos Complementares"

        /// <summary>
        /// This parameterless void method hides UIElement.Focus. A call through a
        /// BotaoHorizontalPadrao reference moves focus to the inner button, but a call through a
        /// base-typed reference still runs the inherited version.
        /// </summary>
        public void Focus()
        {
            this.button.Focus();
        }
        #endregion
    }
}
