/*
 * Names and paths for the ODBC services. DownloadTemporario is PastaTemporario joined with
 * NomeInstalador at compile time, so the download and install steps share one MSI path.
 */
namespace JRUtilitariosDeInstalacao.Subdominio.ODBC.Dominio.Constantes
{
    public class ConstantesUtilitarioODBC
    {
        public const string Nome = "MySQL Connector/ODBC";
        public const string NomeInstalador = "ODBCmysql32.msi";

        public const string DownloadTemporario = @"C:\RALTERO\TempDownloadJR\ODBC\" + NomeInstalador;
        public const string PastaTemporario = @"C:\RALTERO\TempDownloadJR\ODBC\";

        public const string CaminhoConsoleMysql = @"cd C:\Program Files (x86)\MySQL\MySQL Installer for Windows";
        /// <summary>
        /// Installs ODBC 8.0.29 x86 silently; it must be run from the folder set by
        /// CaminhoConsoleMysql.
        /// </summary>
        public const string ArgumentosConsoleMysql = @"MySQLInstallerConsole.exe community install odbc;8.0.29;x86 --silent";
    }
}
