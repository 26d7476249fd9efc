/*
 * Appends the exception of each LogDeErro to a daily text file, creating the folder and the file
 * when they are absent. The file name carries the date on which the instance was built, not the
 * date of each write, so a long-lived instance keeps writing to the same file. Any failure while
 * writing is swallowed.
 */
using System;
using System.IO;
using UtilTratarErros.Dominio.Entidades;
using UtilTratarErros.Dominio.Interfaces;

namespace UtilTratarErros.Infra
{
    internal class ArquivoDeLogInfra : IUtilTratarErrosInfra
    {
        private readonly string _caminhoDoArquivoDeLog = String.Empty;

        public ArquivoDeLogInfra(string caminhoDoArquivoDeLog)
        {
            // The folder is prepended as given, so it must end with a backslash. For example,
            // 'C:\Logs\' gives 'C:\Logs\Log_' followed by day, month and four-digit year, then
            // '.txt'.
            _caminhoDoArquivoDeLog = $"{caminhoDoArquivoDeLog}Log_{DateTime.Now:ddMMyyyy}.txt";
        }

        public ArquivoDeLogInfra()
        {
            // A relative path, resolved against the process's current working directory.
            _caminhoDoArquivoDeLog = $@".\LOGERRO\Log_{DateTime.Now:ddMMyyyy}.txt";
        }

        public void RegistrarLog(LogDeErro log)
        {
            try
            {
                // Keeps everything up to and including the last backslash as the folder. If the
                // path has no backslash, this is the empty string, CreateDirectory throws and the
                // catch swallows it, so nothing is written.
                VerificarPasta(_caminhoDoArquivoDeLog.Substring(0, _caminhoDoArquivoDeLog.LastIndexOf('\\') + 1));

                VerificarArquivo(_caminhoDoArquivoDeLog);

                AdicionarLogErro(log.Erro);
            }
            catch { }        
        }

        private void AdicionarLogErro(Exception erro)
        {
            using (StreamWriter streamWriter = File.AppendText(_caminhoDoArquivoDeLog))
            {
                // Writes a header line with the time of writing and the message, then the full
                // ToString text with its stack trace and inner exceptions.
                streamWriter.WriteLine($"DATA HORA: {DateTime.Now:dd-MM-yyyy HH:mm:ss} - ERRO - {erro.Message}");
                streamWriter.WriteLine($"ERRO: {erro}");
            }
        }

        private void VerificarArquivo(string caminhoArquivo)
        {
            if (!File.Exists(caminhoArquivo))
            {
                // Closing releases the handle so that File.AppendText can open the file straight
                // afterwards.
                FileStream arquivo = File.Create(caminhoArquivo);
                arquivo.Close();
            }
        }

        private static void VerificarPasta(string caminho)
        {
            if (!Directory.Exists(caminho))
                Directory.CreateDirectory(caminho);
        }
    }
}
