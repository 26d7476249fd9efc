/*
 * Window that uploads a list of local files to Drive while showing progress. On load, one
 * background task uploads the files in order and collects their share links in LinkDosAnexos. A
 * second task polls the driver's Porcentagem every 100 ms and pushes it to the bar through the
 * Dispatcher. The upload task sets Concluido in its finally block, which ends the polling loop,
 * and the polling task then closes the window. Callers read LinkDosAnexos and Concluido
 * afterwards.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using Google.Apis.Auth.OAuth2;
using JREnvioEmail.Util;

namespace JREnvioEmail.Subdominio.Gmail.Apresentacao
{
    public partial class ProgressoDoUpload : Window
    {
        private DriverGmailServico DriveService;
        private List<string> Anexos;
        public List<string> LinkDosAnexos = new List<string>();
        public bool Concluido = false;
        /// <summary>
        /// Starts at 1 so the label reads 1 de N while the first file is uploading.
        /// </summary>
        int contador = 1;

        public ProgressoDoUpload(List<string> anexos, UserCredential credencial)
        {
            InitializeComponent();
            Anexos = anexos;
            DriveService = new DriverGmailServico(credencial);
        }

        public ProgressoDoUpload(List<string> anexos, DriverGmailServico driverGmailServico)
        {
            InitializeComponent();
            Anexos = anexos;
            DriveService = driverGmailServico;
        }

        private void Window_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left)
                this.DragMove();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Both tasks run at the same time and are not awaited; they share only Concluido,
            // contador and the driver's progress fields.
            System.Threading.Tasks.Task.Run(()=> SubirArquivo());
            System.Threading.Tasks.Task.Run(() => AtualizarProgressBar());
        }

        void SubirArquivo()
        {
            try
            {
                foreach (var anexo in Anexos)
                {
                    var link = DriveService.SubirArquivoDeAnexo(anexo);
                    LinkDosAnexos.Add(link);
                    contador++;
                }
            }
            catch (Exception e)
            {
                // An upload error ends the loop, and files uploaded before it keep their links;
                // Concluido is still set, so the window closes.
                e.TratarErro();
            }
            finally
            {
                Concluido = true;
            }
        }

        void AtualizarProgressBar()
        {
            try
            {
                do
                {
                    // Controls belong to the UI thread, so this worker queues updates with
                    // BeginInvoke instead of setting them directly.
                    this.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        BarraDeProgresso.Value = Convert.ToDouble(DriveService.Porcentagem);
                        BarraDeProgresso.Tag = $"{DriveService.Porcentagem}%";

                        TbDescriao.Text = $"Enviando para o Google Drive {contador} de {Anexos.Count()} anexo(s)";
                    }));

                    Thread.Sleep(100);
                } while (!Concluido);
            }
            catch (Exception e)
            {
                e.TratarErro();
            }
            finally
            { this.Dispatcher.BeginInvoke(new Action(() =>
            {
                this.Close();
            }));
            }
        }
    }
}
