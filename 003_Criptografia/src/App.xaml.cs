using System.Windows;

namespace Criptografia
{
    /// <summary>
    /// Início do programa Criptografia: abre a JanelaInicial (lista de conexões salvas).
    /// </summary>
    public partial class App : Application
    {
    }
}
