/*
 * Holds the names and folder paths used to download, unpack and place the MySQL installer console.
 * Folder constants end in a backslash because callers join them to file names by plain string
 * concatenation.
 */
using System;

namespace JRUtilitariosDeInstalacao.Subdominio.ConsoleMySQL.Dominio.Constantes
{
    public class ConstantesUtilitarioConsoleMySQL
    {
        public const string Nome = "Console MySQL";
        public const string NomeInstalador = "mysqlcommunity.msi";

        public const string DownloadCaminho = @"C:\RALTERO\TempDownloadJR\Mysql\";
        public const string CaminhoInstalacaoConsoleMysql = @"C:\Program Files (x86)\MySQL\MySQL Installer for Windows\";

        /// <summary>
        /// Joined to DownloadCaminho to give the downloaded zip path and the folder it is extracted
        /// into.
        /// </summary>
        public static string NomePastaAtualizadaCompactada = @"MySQLInstallerLauncher.zip";
        public static string NomePastaAtualizadaDescompactada = @"MySQLInstallerLauncher\";

        public const string CaminhoExecutavelConsoleMysql = @"C:\Program Files (x86)\MySQL\MySQL Installer for Windows\MySQLInstallerLauncher.exe community";
    }
}
