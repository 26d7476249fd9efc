/*
 * Transmits or queries one Z reduction, identified by printer serial and CRZ, on a worker thread,
 * then closes itself. The constructor chooses the label text from enviaRZ and stores the
 * parameters. Window_ContentRendered starts Processo, which builds an EnvioRZ_RequisitoLVIII and
 * calls either RequisitoLVIII or RZ_Conulta. Result boxes appear only when the erro flag was
 * passed as true or the call left _Erro set. In query mode, a processing code of 2 also logs the
 * returned message through JRLogController and is shown in an error box.
 */
namespace PAFECF_EnvioXML.View {
    using EnvioDeArquivosXML;
    using System;
    using System.Windows;


    public partial class EnviandoRZ_Aguarde : Window
    {
        #region VARIAVEIS 

        /// <summary>
        /// These fields are written by the constructor on the UI thread and read by Processo on the
        /// worker thread.
        /// </summary>
        private string mSerieImpressora;
        private int mCRZ;
        private string mNumeroCredencimento;
        /// <summary>
        /// mEnviaRZ is assigned only in the send branch, so in query mode it keeps its default of
        /// false, which sends Processo down the query path.
        /// </summary>
        private bool mEnviaRZ;

        private string mConexao;

        /// <summary>
        /// This flag is always overwritten by the constructor. When it is true, every outcome shows
        /// a message. When it is false, a message appears only if _Erro was set.
        /// </summary>
        private bool mErro = true;

        #endregion

        #region GERAL

        public EnviandoRZ_Aguarde(string serieImpressora,int CRZ, string numeroCredencimento, bool enviaRZ, string conexao, bool erro)
        {
            InitializeComponent();

            lblVersion.Content = VersoesSistema.Version;

            // The branches differ only in the label text and in whether mEnviaRZ is set. The
            // serial, CRZ and credential are stored the same way in both.
            if (enviaRZ)
            {
                lblEnviando.Content = "ENVIANDO CRZ " + CRZ.ToString() + " DA IMPRESSORA " + serieImpressora;
                mSerieImpressora = serieImpressora;
                mCRZ = CRZ;
                mNumeroCredencimento = numeroCredencimento;
                mEnviaRZ = enviaRZ;
            }
            else
            {
                lblEnviando.Content = "CONSULTANDO CRZ " + CRZ.ToString() + " DA IMPRESSORA " + serieImpressora;
                mSerieImpressora = serieImpressora;
                mCRZ = CRZ;
                mNumeroCredencimento = numeroCredencimento;
            }
            

            mConexao = conexao;
            mErro = erro;

        }
        #endregion
        #region PROCESSO PRINCIPAL

        private void Processo()
        {
            // The sender gets the stored connection string and the application base directory.
            EnvioRZ_RequisitoLVIII enviaRz = new EnvioRZ_RequisitoLVIII(mSerieImpressora, mCRZ, mNumeroCredencimento, mConexao, AppDomain.CurrentDomain.BaseDirectory);

            bool retorno;

            if (mEnviaRZ)
            {
                retorno = enviaRz.RequisitoLVIII();

                // Example: with mErro false, a send that returns true with no _Erro shows nothing.
                // If _Erro is set, the box follows retorno, so a true result still shows the
                // success box.
                if (mErro || enviaRz._Erro != null)
                {
                    if (retorno)
                    {

                        MessageBox.Show("Arquivo com Informações da Redução Z do PAF-ECF transmitido com sucesso!" +
                        "\nSerie Impressora :" + mSerieImpressora +
                        "\nCRZ :" + mCRZ +
                        "\nCaminho Gerado : " + enviaRz.CaminhoGerado,
                        "Sucesso!", MessageBoxButton.OK, MessageBoxImage.Information);
                    }
                    else
                    {
                        MessageBox.Show(enviaRz._Erro, "Erro!", MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                }
            }
            else
            {
                // RZ_Conulta fills enviaRz.Retorno, whose Protocolo, Mensagem and
                // SituacaoProcessamentoCodigo are read below.
                retorno = enviaRz.RZ_Conulta();

                if (mErro || enviaRz._Erro != null)
                {
                    if (retorno)
                    {

                        // Code 2 is handled as a failure. The returned message is sent through
                        // JRLogController with the serial, connection and credential, and the box
                        // uses the "Erro!" caption and error icon.
                        if(enviaRz.Retorno.SituacaoProcessamentoCodigo == 2)
                        {
                            EnvioDeArquivosXML.Base.JRLogController JrLog = new EnvioDeArquivosXML.Base.JRLogController(mSerieImpressora, enviaRz.Retorno.Mensagem, mConexao, mNumeroCredencimento);
                            JrLog.EnviarErro();

                            MessageBox.Show("Arquivo com Informações da Redução Z do PAF-ECF consultado com sucesso!" +
                                      "\nSerie Impressora :" + mSerieImpressora +
                                      "\nCRZ :" + mCRZ +
                                      "\nProtocolo :" + enviaRz.Retorno.Protocolo +
                                      "\nMensagem : " + enviaRz.Retorno.Mensagem,
                                      "Erro!", MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                        else
                        {
                            // Any other code is shown as a success, with the code included in the
                            // text.
                            MessageBox.Show("Arquivo com Informações da Redução Z do PAF-ECF consultado com sucesso!" +
                                      "\nSerie Impressora :" + mSerieImpressora +
                                      "\nCRZ :" + mCRZ +
                                      "\nProtocolo :" + enviaRz.Retorno.Protocolo +
                                      "\nMensagem : " + enviaRz.Retorno.Mensagem +
                                      "\nSituacao Processamento Codigo: " + enviaRz.Retorno.SituacaoProcessamentoCodigo,
                                      "Sucesso!", MessageBoxButton.OK, MessageBoxImage.Information);
                        }


                        
                    }
                    else
                    {
                        MessageBox.Show(enviaRz._Erro, "Erro!", MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                }
            }

            // Both branches end here; the close is queued to the dispatcher because this method
            // runs off the UI thread.
            Application.Current.Dispatcher.BeginInvoke(new Action(() => this.Close()));
        }



        private void Window_ContentRendered(object sender, EventArgs e)
        {
            Topmost = false;

            // The work is started only after rendering, so the label is visible while the worker
            // thread runs.
            System.Threading.Thread c = new System.Threading.Thread(new System.Threading.ThreadStart(Processo));

            c.Start();
        }

        #endregion
    }
}
