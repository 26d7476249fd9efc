/*
 * Fixed names and paths for the MySQL Server services: the registry name, the server folder, its
 * two database folders, the temporary backup folder, and two installer console command lines.
 */
namespace JRUtilitariosDeInstalacao.Subdominio.ODBC.Dominio.Constantes
{
    public class ConstantesUtilitarioMySQL
    {
        public const string Nome = "MySQL Server";
        public const string CaminhoInstalacao = @"C:\Mysql\";
        public const string CaminhoBancoRALTERO = @"C:\Mysql\data\raltero\";
        public const string CaminhoBancoECF = @"C:\Mysql\data\ecf\";
        public const string CaminhoBackup = @"C:\MysqlBackupTemp\";

        public const string killMysql = @"taskkill /im ""MySQLInstallerConsole.exe"" /f";
        public const string CaminhoConsoleMysql = @"cd C:\Program Files (x86)\MySQL\MySQL Installer for Windows";
    }
}
