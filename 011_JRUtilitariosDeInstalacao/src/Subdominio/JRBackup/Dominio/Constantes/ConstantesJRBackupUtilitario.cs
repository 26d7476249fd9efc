/*
 * Holds the backup utility's fixed names and paths, including the configuration and connection
 * files that the uninstall step deletes.
 */
namespace JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Constantes
{
    public class ConstantesJRBackupUtilitario
    {
        public const string CaminhoDoarquivoDeConfiguracao = @"C:\RALTERO\ConfigBackup.ini";
        public const string CaminhoDoarquivoDeConexao = @"C:\RALTERO\ConexaoODBC.txt";
        public static string Nome = "VALLAREN Backup";
        public const string NomeInstaladorBackupJR = "BackupJR.exe";
    }
}
