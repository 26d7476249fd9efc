/*
 * Fixed paths and the download address used by the sincronizador install, update and uninstall
 * steps: the temporary download and extraction folders, the install folder, the version file, and
 * the local and installed configuration file.
 */
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using System.Net.Http;
using static JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Dominio.Constantes.ConstantesJRSincronizadorUtilitario;

namespace JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Dominio.Constantes
{
    public class ConstantesJRSincronizadorUtilitario
    {
        public const string DestinoTemporarioDescompactado                  = @"c:\RALTERO\TempDownloadJR\";
        /// <summary>
        /// Extraction targets the parent folder, while the moves and deletes use this subfolder, so
        /// the archive's contents must sit in a JRSincronizador folder for those steps to find
        /// them.
        /// </summary>
        public const string DestinoTemporarioDescompactadoFinal             = @"c:\RALTERO\TempDownloadJR\JRSincronizador\";
        public const string CaminhoJRSincronizador                          = @"c:\RALTERO\JrSincronizador\";
        public const string CaminhoArquivoVersao                            = @"C:\RALTERO\JrSincronizador\versao.txt";
        /// <summary>
        /// Relative to the working directory; this is the same file the configuration dialog
        /// writes.
        /// </summary>
        public const string CaminhoLocalDoArquivoDeConfiguracao             = @".\Config.ini";
        public const string CaminhoFinalDoArquivoDeConfiguracao             = @"c:\raltero\jrsincronizador\Config.ini";
        /// <summary>
        /// These are static fields rather than const, so their values can be reassigned at run
        /// time.
        /// </summary>
        public static string Nome                                           = @"VALLAREN Sincronizador";
        public static string PastaDeBackup                                  = @"c:\RALTERO\TempDownloadJR\bkptemp\";
        public static string DownloadUrl                                    = @"http://www.downloads.example/JrSincronizador.zip";
        public static string CaminhoDownload                                = @"c:\RALTERO\TempDownloadJR\JrSincronizador.zip";


    }
}
