/*
 * A toggle switch: clicking its inner button flips the bool dependency property EstahOn, then
 * forwards the click to Click subscribers. The constructor loads the XAML and then builds two 200
 * ms storyboards that move the element named Bolinha to a left margin of 80 or back to 5.
 */
using System;
using System.Windows;
using System.Windows.Media.Animation;

namespace ZenriTra.controles.botoes.botaoSwitch
{
    public partial class BotaoSwitchPadrao
    {
        /// <summary>
        /// Defaults to false; the EstahOn wrapper below reads and writes only through GetValue and
        /// SetValue.
        /// </summary>
        public static readonly DependencyProperty PropriedadeEstahOn = DependencyProperty.Register(
            "EstahOn",
            typeof(bool),
            typeof(BotaoSwitchPadrao),
            new UIPropertyMetadata(false)
            );

        public bool EstahOn
        {
            get
            {
                return (bool)GetValue(PropriedadeEstahOn);
            }
            set
            {
                SetValue(PropriedadeEstahOn, value);
            }
        }

        public event RoutedEventHandler Click;

        private static Duration _duracaoAnimacao = new Duration(TimeSpan.FromMilliseconds(200));

        private Storyboard _animacaoAtiva;
        private Storyboard _animacaoDesativa;

        public BotaoSwitchPadrao()
        {
            this.InitializeComponent();

            this.AdicionarAnimacoes();
        }

        private void button_Click(object sender, RoutedEventArgs e)
        {
            // The state flips before subscribers run, so a Click handler reading EstahOn sees the
            // new value.
            EstahOn = !EstahOn;

            if (Click != null)
            {
                Click(this, e);
            }
        }

        private void AdicionarAnimacoes()
        {
            AdicionarEventosDasAnimacoes(ref _animacaoAtiva, true);
            AdicionarEventosDasAnimacoes(ref _animacaoDesativa, false);
        }

        /// <summary>
        /// Taking the field by ref lets one routine fill either storyboard; ativa picks the target
        /// margin.
        /// </summary>
        private void AdicionarEventosDasAnimacoes(ref Storyboard storyboard, bool ativa)
        {
            storyboard = new Storyboard();
            storyboard.Children.Clear();
            storyboard.Children.Add(AnimacaoDaPosicaoDoTitulo(ativa));
        }

        private Timeline AnimacaoDaPosicaoDoTitulo(bool ativo)
        {
            // With no From, the animation starts at the current Margin.
            var animation = new ThicknessAnimation()
            {
                Duration = _duracaoAnimacao,
                To = ativo ? new Thickness(80, 5, 0, 0) : new Thickness(5, 5, 0, 0),
            };

            // The target is resolved by name, so an element called Bolinha must exist in this
            // control's XAML.
            Storyboard.SetTargetName(animation, "Bolinha");
            Storyboard.SetTargetProperty(animation, new PropertyPath(MarginProperty));

            return animation;
        }
    }
}
