using System;
using System.Windows;

namespace DownloadXMLApp
{
    /// <summary>
    /// Início do programa: guarda os argumentos em mArgs ([0] conexão ODBC, [1] ação, depois
    /// chave / justificativa / EXIBIRMENSAGEM) e cria a MainWindow, cujo construtor executa a ação.
    /// </summary>
    public partial class App : Application
    {
        /// <summary>
        /// Argumentos da linha de comando; vazio (não nulo) quando não há nenhum.
        /// </summary>
        public static String[] mArgs;

        protected override void OnStartup(StartupEventArgs e)
        {
            AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(CurrentDomain_UnhandledException);
            base.OnStartup(e);
        }

        private void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            Exception ExceptionSistema = (Exception)e.ExceptionObject;

            MessageBox.Show(ExceptionSistema.Message, "Erro!", MessageBoxButton.OK, MessageBoxImage.Stop);
        }

        private void Application_Startup(object sender, StartupEventArgs e)
        {
            if (e.Args.Length > 0)
                mArgs = e.Args;
            else
                mArgs = new string[0];

            MainWindow janela = new MainWindow();

            // Com argumentos a ação já rodou no construtor da janela, que se fechou; sem eles a
            // janela fica aberta para digitar a chave.
            if (mArgs.Length > 0)
                System.Windows.Application.Current.Shutdown(); //Sem esta linha, o windows não finaliza a task do aplicativo. 
            else
                janela.Show();
        }
    }
}
