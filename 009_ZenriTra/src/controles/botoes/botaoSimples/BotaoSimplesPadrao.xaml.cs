/*
 * Wraps a button so that Button_Click re-raises its click as this control's own Click, with the
 * control as sender and the same event args.
 */
using System.Windows;
using System.Windows.Controls;

namespace ZenriTra.Controles.Botoes.BotaoSimples
{
    public partial class BotaoSimplesPadrao : UserControl
    {
        #region "Construtores"

        public BotaoSimplesPadrao()
        {
            InitializeComponent();
        }

        #endregion

        #region "Controles e Códigos dos gatilhos"

        public event RoutedEventHandler Click;

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            if (Click != null)
            {
                Click(this, e);
            }
        }

        #endregion
    }
}
