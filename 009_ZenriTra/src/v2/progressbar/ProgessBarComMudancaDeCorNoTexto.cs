/*
 * Extends ProgressBar with a margin and a vertical alignment named for the inner text. Both are
 * stored as dependency properties for a style or template to bind, and the class adds no behavior
 * of its own.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace ZenriTra.v2.progressbar
{
    public class ProgessBarComMudancaDeCorNoTexto : ProgressBar
    {
        public static readonly DependencyProperty MargemDoTextoInternoProperty =
            DependencyProperty.Register("MargemDoTextoInterno", typeof(Thickness), typeof(ProgessBarComMudancaDeCorNoTexto), new UIPropertyMetadata(new Thickness()));

        public Thickness MargemDoTextoInterno
        {
            get => (Thickness)GetValue(MargemDoTextoInternoProperty);
            set => SetValue(MargemDoTextoInternoProperty, value);
        }

        /// <summary>
        /// The default Stretch fills the available height, and the zero Thickness default above
        /// leaves no margin.
        /// </summary>
        public static readonly DependencyProperty AliamentoVerticalTextoInternoProperty =
            DependencyProperty.Register("AliamentoVerticalTextoInterno", typeof(VerticalAlignment), typeof(ProgessBarComMudancaDeCorNoTexto), new UIPropertyMetadata(VerticalAlignment.Stretch));

        public VerticalAlignment AliamentoVerticalTextoInterno
        {
            get => (VerticalAlignment)GetValue(AliamentoVerticalTextoInternoProperty);
            set => SetValue(AliamentoVerticalTextoInternoProperty, value);
        }
    }
}
