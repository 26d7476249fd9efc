/*
 * Window that asks for an address to send a test email to. The caller reads EhParaTestar and
 * EmailTeste after it closes. Only Testar sets them, through the send button or Return. The back
 * button and Escape close the window with EhParaTestar still false.
 */
using System.Windows;
using System.Windows.Input;

namespace JREnvioEmail.Apresentacao
{
    public partial class TelaParaTesteDeEmail : Window
    {
        private const string _emailTest = "emailteste@teste.example";
        public string EmailTeste { get; private set; }
        public bool EhParaTestar { get; private set; }

        public TelaParaTesteDeEmail()
        {
            InitializeComponent();
        }

        private void btnEnviar_Click(object sender, RoutedEventArgs e)
        {
            Testar();
        }

        private void Fechar()
        {
            Close();
        }

        private void Testar()
        {
            EhParaTestar = true;
            EmailTeste = TbEmail.Text;
            Fechar();
        }

        private void btVoltar_Click(object sender, RoutedEventArgs e)
        {
            Fechar();
        }

        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            // Return and Escape are checked separately, and both paths end by closing the window.
            if (e.Key == Key.Return) Testar();

            if (e.Key == Key.Escape) Fechar();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Cleared on load so that closing without sending reports that no test was requested.
            EhParaTestar = false;

            TbEmail.Text = _emailTest;
        }
    }
}
