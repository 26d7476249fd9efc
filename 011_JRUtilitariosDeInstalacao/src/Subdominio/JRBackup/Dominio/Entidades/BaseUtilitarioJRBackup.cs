/*
 * Gathers the steps that the backup utility's install, update and uninstall services share. Each
 * step is a parameterless method, and the subclasses wrap these methods in tasks. They all work on
 * one temp folder under C:\RALTERO: the installer is downloaded there as BackupJR.exe, unpacked as
 * a zip into the same folder, and its Setup.msi is run. The JRBackup service is stopped and
 * started by name, and the version found in the registry decides whether the old program is
 * removed.
 */
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using UtilTratarErros.Dominio.Constantes;
using static Compartilhado.Dominio.Enumeraveis.TipoInstalacao;
using static Compartilhado.Servicos.MetodosPublicos;
using static Compartilhado.Servicos.UtilTratarArquivos;
using static Compartilhado.Util.UtilCMD;
using static Compartilhado.Util.UtilRegedit;
using static JRUtilitariosDeInstalacao.Dominio.Constantes.ConstantesJRUtilitario;
using static JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Constantes.ConstantesJRBackupUtilitario;
using JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Constantes;

namespace JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Entidades
{
    public abstract class BaseUtilitarioJRBackup : BaseUtilitario
    {
        private const string NomeDoServico = "JRBackup";

        protected BaseUtilitarioJRBackup() : base(ConstantesJRBackupUtilitario.Nome)
        {
        }

        protected override void BaixarArquivosTemporarios()
        {
            // The downloaded .exe is the same file that ExtrairPacote later opens as a zip, so the
            // two paths must stay in step.
            BaixarArquivos(ObterURLdoInstalador("VALLAREN BACKUP"), @"C:\RALTERO\TempDownloadJR\BackupJR.exe", 70, 0);
        }
        protected void ExtrairPacote()
        {
            ExtrairArquivoZip(@"C:\RALTERO\TempDownloadJR\BackupJR.exe", @"C:\RALTERO\TempDownloadJR\");
        }
        protected void CriandoArquivoCripto()
        {
            // The relative source path resolves against the process's current directory, so this
            // step needs ConexaoODBC.txt to be in the working folder.
            CopiarArquivo(@".\ConexaoODBC.txt", @"C:\RALTERO\");
        }

        protected void InstalarPacote()
        {
            InstalarSoftware(MSI, @"C:\RALTERO\TempDownloadJR\Setup.msi", "");
        }
        protected void IniciarServico()
        {
            DefinirStatusDoServico(NomeDoServico, true);
        }
        protected void PararServico()
        {
            DefinirStatusDoServico(NomeDoServico, false);
        }

        protected void RemoverAntigo()
        {
            // An empty version string from the registry means the program is not installed, so
            // removal is skipped.
            if (!ObterVersaoProgramaInstaladoPeloRegedit(Nome).Equals(""))
              RemoverPrograma(Nome);
        }

        protected void ExcluirArquivosTemporarios()
        {
            // Blocks until the folder deletion finishes, so the next step never starts on a
            // half-deleted folder.
            ExcluirPasta(@"C:\RALTERO\TempDownloadJR\").Wait();
        }
        protected void RemoverArquivoDeConfiguracao()
        {
            ExcluirArquivo(CaminhoDoarquivoDeConfiguracao);
            ExcluirArquivo(CaminhoDoarquivoDeConexao);
        }
    }
}
