using System;
using System.Linq;
using System.Windows;

namespace JR_Download_WPF
{
    public partial class App : Application
    {
        /// <summary>
        /// Started with the argument "painel" (also "/painel" or "-painel"), only the VALLAREN Painel
        /// is updated, and the panel is opened again when the window closes.
        /// </summary>
        public static bool EhParaAtualizarSomenteOPainel { get; private set; }

        private void Application_Startup(object sender, StartupEventArgs e)
        {
            EhParaAtualizarSomenteOPainel = e.Args.Any(i => i.TrimStart('/', '-').Equals("painel", StringComparison.OrdinalIgnoreCase));
        }
    }
}
