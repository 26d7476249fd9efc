/*
 * Hands out the backup utility's install, update and uninstall services and reports the installed
 * version from the registry, where an empty string means it is not installed. Only the installer
 * receives Argumentos, and those decide whether it shows the connection dialog.
 */
using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using static Compartilhado.Util.UtilRegedit;
using static JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Constantes.ConstantesJRBackupUtilitario;

namespace JRUtilitariosDeInstalacao.Subdominio.JRBackup.Servico
{
    public class UtilitarioBackupJRServico : UtilitarioBaseServico
    {
        public override IUtilitario ObterServicoAtualizacao()
        {
            return new AtualizadorBackupJRServico();
        }

        public override IUtilitario ObterServicoDesinstalacao()
        {
            return new DesinstaladorBackupJRServico();
        }

        public override IUtilitario ObterServicoInstalacao()
        {
            return new InstaladorBackupJRServico(Argumentos);
        }

        public override string ObterVersaoInstalada()
        {
            return ObterVersaoProgramaInstaladoPeloRegedit(Nome);
        }
    }
}
