/*
 * At startup this builds the whole object chain once and shows the main window with it, passing
 * the DSN name as a literal.
 */
using BancoDeDados.Servico;
using JR_EtiquetaPersonalizada.Infra;
using JR_EtiquetaPersonalizada.Servico;
using System.Windows;

namespace JR_EtiquetaPersonalizada
{
    /// <summary>
    /// Início do programa: conexão RALTERO → infra → serviço → MainWindow.
    /// </summary>
    public partial class App : Application
    {
        private void Application_Startup(object sender, StartupEventArgs e)
        {
            new MainWindow(new EtiquetaPersonalizadaServico(new EtiquetaPersonalizadaInfra(new BancoDeDadosMySQLServico("DSN=RALTERO")))).Show();
        }
    }
}
