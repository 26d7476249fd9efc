/*
 * Main-window helper that forwards configuration reads, saves and test sends to the service, lets
 * the user pick a credential file, and reports the application version. A test send builds a fixed
 * plain-text message to the typed recipients and uses the configuration on screen, not the stored
 * one. ObterCredencial opens a file dialog and returns the first line of the chosen JSON file, or
 * an empty string when nothing usable is picked or reading fails.
 */
using JREnvioEmail.Dominio.Entidades;
using JREnvioEmail.Util;
using Compartilhado.Servicos;
using Microsoft.Win32;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace JREnvioEmail.Servico
{
    public class MotorMainWindow
    {
        private readonly JREnvioEmailServico _servico;
        public MotorMainWindow(JREnvioEmailServico servico)
        {
            this._servico = servico;
        }

        public EmailConfiguracao ObterConfiguracaoEmail() => _servico.ObterConfiguracaoDoEmail();
        public void SalvarConfiguracaoEmail(EmailConfiguracao configuracao) => _servico.SalvarConfiguracoesDoEmail(configuracao);
        public void TestarEmail(EmailConfiguracao configuracao, string destinatario) => _servico.EnviarEmail(configuracao, new Email(destinatario, "Teste", "Teste de email"));
        public string ObterCredencial()
        {
            try
            {
                string caminhoArquivo = this.ObterCaminhoArquivo();

                // Cancelling keeps the default FileName, which has no ".json", so an empty string
                // comes back; the check is a substring match, so any path containing ".json"
                // passes.
                if (!caminhoArquivo.Contains(".json"))
                    return "";

                // First() throws when the file is missing or empty, since the line list is then
                // empty; the catch reports the error and returns an empty string.
                return ObterLinhasDeUmArquivoDeTexto(caminhoArquivo).First();
            }
            catch (Exception ex)
            {
                TratarErros.TratarErro(ex);
                return "";
            }
        }
    

        private string ObterCaminhoArquivo()
        {
            // Names and existence are not checked, so the dialog can return a path that does not
            // exist, and ObterLinhasDeUmArquivoDeTexto then gives no lines.
            var openFileDialog = new OpenFileDialog()
            {
                InitialDirectory = "C:\\RALTERO\\",
                ValidateNames = false,
                CheckFileExists = false,
                CheckPathExists = false,
                Filter = "JSON|*.json|All|*.*",
                FileName = "Credencial do sistema"
            };
            openFileDialog.ShowDialog();

            return openFileDialog.FileName;
        }
        private List<string> ObterLinhasDeUmArquivoDeTexto(string caminhoDoArquivo)
        {
            List<string> linhas = new List<string>();

            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(caminhoDoArquivo))
            {
                foreach (string linha in File.ReadLines(caminhoDoArquivo))
                    linhas.Add(linha);
            }

            return linhas;
        }

        public string ObterVersao()
        {
            var version = Assembly.GetEntryAssembly().GetName().Version;
            return $" - {version}";
        }

        internal void ExibirAnexosGmail(EmailConfiguracao emailConfiguracao, System.Windows.Window janelaPrincipal)
        {
            // A new Gmail sender is built for the configuration on each call.
            this._servico.ObterServicoGmail(emailConfiguracao).ExibirTelaDeAnexosGmail(janelaPrincipal);
        }
    }
}
