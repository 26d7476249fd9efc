/*
 * Adds text and layout settings on top of the shared button base: a main string, a secondary
 * string and a size for the text area. All three are dependency properties that subclasses
 * inherit.
 */
using ZenriTra.v2.botoes.botaoBase;
using System.Windows;

namespace ZenriTra.v2.botoes.botaoPrincipal
{
    public class BotaoPrincipal : BotaoBase
    {
        public static readonly DependencyProperty TextoPrincipalProperty =
            DependencyProperty.Register("TextoPrincipal", typeof(string), typeof(BotaoPrincipal), new UIPropertyMetadata(null));

        public string TextoPrincipal
        {
            get => (string)GetValue(TextoPrincipalProperty);
            set => SetValue(TextoPrincipalProperty, value);
        }

        public static readonly DependencyProperty TextoSecundarioProperty =
            DependencyProperty.Register("TextoSecundario", typeof(string), typeof(BotaoPrincipal), new UIPropertyMetadata(null));

        public string TextoSecundario
        {
            get => (string)GetValue(TextoSecundarioProperty);
            set => SetValue(TextoSecundarioProperty, value);
        }

        /// <summary>
        /// Typed as GridLength so it can feed a grid row or column size directly. The default Auto
        /// sizes to content, while a pixel value fixes the space and a star value such as 2* shares
        /// it.
        /// </summary>
        public static readonly DependencyProperty TamanhoDoCampoParaTextoProperty =
            DependencyProperty.Register("TamanhoDoCampoParaTexto", typeof(GridLength), typeof(BotaoPrincipal), new UIPropertyMetadata(GridLength.Auto));

        public GridLength TamanhoDoCampoParaTexto
        {
            get => (GridLength)GetValue(TamanhoDoCampoParaTextoProperty);
            set => SetValue(TamanhoDoCampoParaTextoProperty, value);
        }
    }
}
