/*
 * Updates an installed backup utility by returning its steps in order, each an unstarted task
 * paired with a label and a number that rises to 100. The temp folder is cleared, then the package
 * is downloaded and unpacked. Next the service is stopped and the old program removed, the new
 * Setup.msi is installed and the service is started again. The temp folder is cleared once more at
 * the end.
 */
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Entidades;
using System.Threading.Tasks;
using static Compartilhado.Util.UtilRegedit;
using static JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Constantes.ConstantesJRBackupUtilitario;

namespace JRUtilitariosDeInstalacao.Subdominio.JRBackup.Servico
{
    public class AtualizadorBackupJRServico : BaseUtilitarioJRBackup
    {
        /// <summary>
        /// An empty version from the registry means nothing is installed, so there is nothing to
        /// update.
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            return !ObterVersaoProgramaInstaladoPeloRegedit(Nome).Equals("");
        }

        public override System.Collections.Generic.List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // Only the download step carries true as its last flag. Clearing the temp folder first
            // means an old BackupJR.exe or Setup.msi cannot be unpacked or installed in place of
            // the new download.
            return new System.Collections.Generic.List<EtapaUtilitario>() {
                new EtapaUtilitario("Iniciando instalação", 0, new Task(InicioPadrao), false),
                new EtapaUtilitario("Iniciando instalação", 0, new Task(ExcluirArquivosTemporarios), false),
                new EtapaUtilitario("Baixando arquivos temporários", 0, new Task(BaixarArquivosTemporarios), true),
                new EtapaUtilitario("Extraindo arquivos temporários", 75, new Task(ExtrairPacote), false),
                new EtapaUtilitario("Parando serviço", 78, new Task(PararServico), false),
                new EtapaUtilitario("Removendo versão antiga", 80, new Task(RemoverAntigo), false),
                new EtapaUtilitario("instalando pacote", 85, new Task(InstalarPacote), false),
                new EtapaUtilitario("Iniciar serviço", 90, new Task(IniciarServico), false),
                new EtapaUtilitario("Excluir arquivos temporários", 95, new Task(ExcluirArquivosTemporarios), false),
                new EtapaUtilitario("Finalizando", 100, new Task(FimPadrao), false)
                };
        }
    }
}
