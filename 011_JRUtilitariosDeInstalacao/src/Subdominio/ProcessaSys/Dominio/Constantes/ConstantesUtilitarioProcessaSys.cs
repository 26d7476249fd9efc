/*
 * Fixed names and Windows paths for the ProcessaSys web site: the IIS site name, the connection
 * file name, the download and unzip locations in the temporary folder, the old and new install
 * folders, and the backup folder.
 */
namespace JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Dominio.Constantes
{
    public class ConstantesUtilitarioProcessaSys
    {
        public const string Nome = "ProcessaSys";
        public const string NomeSite = "processasisweb";
        public const string dbconection = "dbconnection.txt";

        public const string DownloadCaminho = "C:\\RALTERO\\TempDownloadJR\\PROCESSASISWEB.zip";
        public const string CaminhoDescompatado = "C:\\RALTERO\\TempDownloadJR\\PROCESSASISWEB\\";

        public const string CaminhoAntigoProcessaSisWeb = "c:\\PROCESSASISWEB\\";
        public const string CaminhoNovoProcessaSisWeb = "C:\\RALTERO\\PROCESSASISWEB\\";
        public const string CaminhoArquivoVersao = "C:\\RALTERO\\PROCESSASISWEB\\Versao.txt";
        public const string PastaDeBackup = "C:\\RALTERO\\TempDownloadJR\\bkptemp\\";
    }
}
