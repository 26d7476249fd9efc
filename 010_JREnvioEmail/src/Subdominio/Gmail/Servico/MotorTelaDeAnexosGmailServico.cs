/*
 * Thin layer between the attachment window and DriverGmailServico: listing and deleting pass
 * straight through, and uploading first asks the user to pick a local file.
 */
using Google.Apis.Drive.v3.Data;
using JREnvioEmail.Subdominio.Gmail.Dominio.Entidades;
using File = Google.Apis.Drive.v3.Data.File;
using Microsoft.Win32;

namespace JREnvioEmail.Subdominio.Gmail.Servico
{
    internal class MotorTelaDeAnexosGmailServico
    {
        private readonly DriverGmailServico _driverGmailServico;

        public MotorTelaDeAnexosGmailServico(DriverGmailServico driverGmailServico)
        {
            _driverGmailServico = driverGmailServico;
        }

        internal void DeletarAnexo(File file)
        {
            _driverGmailServico.DeletarArquivo(file);
        }

        internal System.Collections.IEnumerable ObterListaDeAnexos()
        {
            return _driverGmailServico.ObterListaDeArquivosNoDiretorioPrincipal();
        }

        internal void SubirArquivo()
        {
            // Name and path checks are off, so the dialog accepts a typed name even if no such
            // file exists; the start folder, the JSON filter and the suggested name are fixed.
            var openFileDialog = new OpenFileDialog()
            {
                InitialDirectory = @"C:\RALTERO\",
                ValidateNames = false,
                CheckFileExists = false,
                CheckPathExists = false,
                Filter = "JSON|*.json|All|*.*",
                FileName = "Credencial do sistema",
            };

            // ShowDialog returns a nullable bool that is true only when the user confirms.
            if (openFileDialog.ShowDialog().Value)
                _driverGmailServico.SubirArquivoDeAnexo(openFileDialog.FileName);
        }
    }
}
