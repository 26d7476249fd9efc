/*
 * Shows the stock being sent for one reference date, does the sending on a worker thread, and then
 * closes itself. The constructor fills the labels and stores the date and credential number. When
 * the content has been rendered, Window_ContentRendered starts Processo on a new thread. Processo
 * builds an EnvioEstoque_RequisitoLIX, calls RequisitoLIX with the stored date, reports a non-null
 * _Erro in a message box, and queues the close on the dispatcher. ConsultarProtocolo follows the
 * same build, call, report and close sequence for a protocol query.
 */
namespace PAFECF_EnvioXML.View
{
    using EnvioDeArquivosXML;
    using System;
    using System.Runtime.InteropServices;
    using System.Threading;
    using System.Windows;
    
    public partial class EnviandoEstoque_Aguarde : Window
    {
        [DllImport("C:\\Windows\\System32\\user32.dll")]
        private static extern bool SetForegroundWindow(IntPtr hWnd);

        private DateTime Data { get; set; }

        private string NumeroCredencimento { get; set; }

        #region GERAL

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {

        }

        public EnviandoEstoque_Aguarde(DateTime dataReferencia, string numeroCredenciamento)
        {
            InitializeComponent();

            lblVersion.Content = VersoesSistema.Version;

            // The date is written as a two-digit day and month and a four-digit year, separated by
            // hyphens.
            lblEnviando.Content = "ENVIANDO ESTOQUE DO DIA " + dataReferencia.ToString("dd-MM-yyyy");

            Data = dataReferencia;

            NumeroCredencimento = numeroCredenciamento;
            
        }
        #endregion

        #region PROCESSO PRINCIPAL

        private void Processo()
        {
            // The application base directory is passed along with the credential number.
            EnvioEstoque_RequisitoLIX enviaEstoque = new EnvioEstoque_RequisitoLIX(NumeroCredencimento, AppDomain.CurrentDomain.BaseDirectory);

            enviaEstoque.RequisitoLIX(Data);

            // A non-null _Erro is the only failure signal read here, so a send with no error
            // closes without any message.
            if (enviaEstoque._Erro != null)
                MessageBox.Show(enviaEstoque._Erro, "Erro!", MessageBoxButton.OK, MessageBoxImage.Error);

            // Processo runs off the UI thread, so the close is queued to the dispatcher instead of
            // being called directly.
            Application.Current.Dispatcher.BeginInvoke(new Action(() => this.Close()));
        }

        private void ConsultarProtocolo(string protocolo)
        {
            EnvioEstoque_RequisitoLIX enviaEstoque = new EnvioEstoque_RequisitoLIX(NumeroCredencimento, AppDomain.CurrentDomain.BaseDirectory);

            // If the query returns false, the text shown is whatever the sender left in _Erro.
            if(enviaEstoque.ConsultarEnvio(protocolo))
            {
                MessageBox.Show("Protocolo " + protocolo + " consultado com sucesso!", "Sucesso!", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            else
                MessageBox.Show(enviaEstoque._Erro, "Erro!", MessageBoxButton.OK, MessageBoxImage.Error);

            Application.Current.Dispatcher.BeginInvoke(new Action(() => this.Close()));
        }
        

        private void Window_ContentRendered(object sender, EventArgs e)
        {
            // Topmost is cleared before the work starts, so the window stops staying above others
            // while the thread runs.
            Topmost = false;

            // Starting the work only after rendering lets the label appear first and keeps the UI
            // thread free.
            Thread c = new Thread(new ThreadStart(Processo));

            c.Start();
        }

        #endregion
    }
}
