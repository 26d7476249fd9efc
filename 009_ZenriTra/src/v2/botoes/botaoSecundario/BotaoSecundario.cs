/*
 * Builds on the main button with two Visibility settings for image animations. Its constructor
 * hides the background one on every new instance.
 */
using ZenriTra.v2.botoes.botaoPrincipal;
using System.Windows;

namespace ZenriTra.v2.botoes.botaoSecundario
{
    public class BotaoSecundario : BotaoPrincipal
    {
        public static readonly DependencyProperty VisibilidadeDaAnimacaoDaImagemProperty =
            DependencyProperty.Register("VisibilidadeDaAnimacaoDaImagem", typeof(Visibility), typeof(BotaoSecundario), new UIPropertyMetadata(Visibility.Visible));

        public Visibility VisibilidadeDaAnimacaoDaImagem
        {
            get => (Visibility)GetValue(VisibilidadeDaAnimacaoDaImagemProperty);
            set => SetValue(VisibilidadeDaAnimacaoDaImagemProperty, value);
        }

        public static readonly DependencyProperty VisibilidadeDaAnimacaoDeFundoDaImagemProperty =
            DependencyProperty.Register("VisibilidadeDaAnimacaoDeFundoDaImagem", typeof(Visibility), typeof(BotaoSecundario), new UIPropertyMetadata(Visibility.Visible));

        public Visibility VisibilidadeDaAnimacaoDeFundoDaImagem
        {
            get => (Visibility)GetValue(VisibilidadeDaAnimacaoDeFundoDaImagemProperty);
            set => SetValue(VisibilidadeDaAnimacaoDeFundoDaImagemProperty, value);
        }

        /// <summary>
        /// The constructor stores Collapsed as a local value, which outranks style setters and
        /// triggers in WPF's value precedence, so a style cannot turn it back to Visible. Setting
        /// it directly, binding it, or calling ClearValue (which restores the registered Visible)
        /// can.
        /// </summary>
        public BotaoSecundario()
        {
            this.VisibilidadeDaAnimacaoDeFundoDaImagem = Visibility.Collapsed;
        }
    }
}
