// Test-only stand-in for the WPF types that the tested classes use (see PresentationFramework.csproj).
namespace System.Windows
{
    /// <summary>
    /// Only holds four margins; the constructor takes them in left, top, right, bottom order and
    /// sets the matching properties.
    /// </summary>
    public struct Thickness
    {
        public Thickness(double esquerda, double cima, double direita, double baixo) { Left = esquerda; Top = cima; Right = direita; Bottom = baixo; }
        public double Left { get; set; }
        public double Top { get; set; }
        public double Right { get; set; }
        public double Bottom { get; set; }
    }

    public enum MessageBoxButton { OK = 0, OKCancel = 1, YesNoCancel = 3, YesNo = 4 }
    /// <summary>
    /// Several names share a value, such as Error, Hand and Stop at 16, so they compare equal to
    /// one another.
    /// </summary>
    public enum MessageBoxImage { None = 0, Error = 16, Hand = 16, Stop = 16, Question = 32, Exclamation = 48, Warning = 48, Asterisk = 64, Information = 64 }
    public enum MessageBoxResult { None = 0, OK = 1, Cancel = 2, Yes = 6, No = 7 }

    /// <summary>
    /// Shows nothing. Each call adds its text to Mensagens and returns Resposta, so a test sets the
    /// answer before the call and reads the texts afterwards. Both fields are static and shared
    /// across tests, and nothing here clears them.
    /// </summary>
    public static class MessageBox
    {
        /// <summary>What the next dialogs answer; the test sets it.</summary>
        public static MessageBoxResult Resposta = MessageBoxResult.OK;
        /// <summary>The texts shown, in order.</summary>
        public static System.Collections.Generic.List<string> Mensagens = new System.Collections.Generic.List<string>();

        public static MessageBoxResult Show(string texto) { Mensagens.Add(texto); return Resposta; }
        /// <summary>
        /// The longer overloads drop the title, buttons and image and pass on only the text.
        /// </summary>
        public static MessageBoxResult Show(string texto, string titulo) => Show(texto);
        public static MessageBoxResult Show(string texto, string titulo, MessageBoxButton botoes) => Show(texto);
        public static MessageBoxResult Show(string texto, string titulo, MessageBoxButton botoes, MessageBoxImage imagem) => Show(texto);
    }
}
