/*
 * Keeps the backup settings in a text file at a fixed path, with each setting at a set line
 * number, and opens dialogs for choosing folders. SalvarConfiguracoes writes 26 lines, and
 * ObterConfiguracoes reads the same slots back: 0 is the main destination, 4–9 are the six times,
 * 22 is the secondary destination, 23 is the source disk and 24 is the crypto path. Both methods
 * must change together. MascaraHora formats times as they are typed. The two dialog methods return
 * a folder or a drive root, or an empty string when nothing was chosen.
 */
using Compartilhado.Servicos;
using JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Entidades;
using Microsoft.Win32;
using System.Collections.Generic;
using System.IO;

namespace JRUtilitariosDeInstalacao.Subdominio.JRBackup.Aplicacao
{
    public class MotorTelaDeConfiguracaoBackupJR
    {
        #region Atributos

        /// <summary>
        /// Save and load both use this path, so the file is always overwritten in place.
        /// </summary>
        const string _caminhoArquivoConfiguracaoBackup = @"c:\raltero\ConfigBackup.ini";

        #endregion

        #region Metodos
        public void SalvarConfiguracoes(ConfiguracaoBackupJR configuracao)
        {
            // The slots with no setting are still written as empty lines, so every setting stays
            // at the line number the loader expects.
            string[] linhasOld = new string[26];

            linhasOld[0] = string.IsNullOrEmpty(configuracao.DestinhoPrincipal) ? @"c:\" : configuracao.DestinhoPrincipal;
            for (int i = 1; i < 4; i++)
                linhasOld[i] = string.Empty;

            // The offset i - 3 maps slot 4 to time 1 and slot 9 to time 6.
            for (int i = 4; i < 10; i++)
                linhasOld[i] = configuracao.ObterHoraAgendada(i - 3);

            for (int i = 10; i < 18; i++)
                linhasOld[i] = string.Empty;

            // Slot 18 is always written as "1", whatever the configuration holds.
            linhasOld[18] = "1";

            for (int i = 19; i < 22; i++)
                linhasOld[i] = string.Empty;

            linhasOld[22] = string.IsNullOrEmpty(configuracao.DestinoSecundario) ? "" : configuracao.DestinoSecundario;

            linhasOld[23] = string.IsNullOrEmpty(configuracao.DiscoOrigem) ? @"C:\" : configuracao.DiscoOrigem;

            linhasOld[24] = string.IsNullOrEmpty(configuracao.CaminhoDoCripto) ? "" : configuracao.CaminhoDoCripto;

            linhasOld[25] = string.Empty;

            // The writer below opens in append mode, so the old file is deleted first. Otherwise
            // the new 26 lines would follow the old ones, and the loader would keep reading the
            // old lines at the start of the file.
            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(_caminhoArquivoConfiguracaoBackup))
                UtilTratarArquivos.ExcluirArquivo(_caminhoArquivoConfiguracaoBackup);

            StreamWriter arquivo = new(_caminhoArquivoConfiguracaoBackup, true);
            foreach (string linha in linhasOld)
                arquivo.WriteLine(linha);

            arquivo.Flush();
            arquivo.Close();
        }

        public ConfiguracaoBackupJR ObterConfiguracoes()
        {
            ConfiguracaoBackupJR configuracao = new();
            // If there is no file, the default-constructed configuration is returned.
            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(_caminhoArquivoConfiguracaoBackup))
            {
                string[] linhas = File.ReadAllLines(_caminhoArquivoConfiguracaoBackup);
                // Indexing up to 24 assumes a file written by SalvarConfiguracoes. A file with
                // fewer than 25 lines throws IndexOutOfRangeException.
                configuracao = new ConfiguracaoBackupJR(linhas[23], linhas[0], linhas[22], linhas[24]);

                List<string> lstHoras = new();
                for (int i = 4; i < 10; i++)
                    lstHoras.Add(linhas[i]);

                configuracao.AdicionarHoraAgendada(lstHoras);
            }

            return configuracao;
        }

        public string MascaraHora(string valorCampo)
        {
            // Three digits with no colon get a colon after the first two. For example, "123"
            // becomes "12" + ":" + "3" = "12:3". Replace removes every copy of the first two
            // characters, so "111" gives "11:1".
            if (!valorCampo.Contains(":") && valorCampo.Length == 3)
                valorCampo = valorCampo.Substring(0, 2) + ":" + valorCampo.Replace(valorCampo.Substring(0, 2), "");

            return valorCampo;
        }

        public string ObterCaminhoDestino()
        {
            // This file dialog is used to pick a folder. The placeholder name lets the user accept
            // inside any folder, and the checks are off so the nonexistent name passes.
            OpenFileDialog dialog = new()
            {
                InitialDirectory = @"C:\",
                ValidateNames = false,
                CheckFileExists = false,
                CheckPathExists = false,
                FileName = "Selecione a Pasta"
            };
            dialog.ShowDialog();

            // When the dialog is cancelled, FileName still holds the placeholder, so the result is
            // an empty string.
            if (string.IsNullOrEmpty(dialog.FileName) || dialog.FileName.Equals("Selecione a Pasta"))
                return "";

            // When the user accepts in C:\Backup, FileName is "C:\Backup\Selecione a Pasta", and
            // DirectoryName returns "C:\Backup".
            return new FileInfo(dialog.FileName).DirectoryName;
        }

        public string ObterDiscoDeOrigem()
        {
            OpenFileDialog dialog = new()
            {
                InitialDirectory = @"C:\",
                ValidateNames = false,
                CheckFileExists = false,
                CheckPathExists = false,
                FileName = "Selecione a Pasta"
            };
            dialog.ShowDialog();

            if (string.IsNullOrEmpty(dialog.FileName) || dialog.FileName.Equals("Selecione a Pasta"))
                return "";

            string folderPath = new FileInfo(dialog.FileName).DirectoryName;
            // Only the drive root is kept. For example, "D:\Dados" becomes "D:\".
            return folderPath.Substring(0, 3);
        }
        #endregion
    }
}
