/*
 * Uninstalls the backup utility: it stops the JRBackup service, removes the program if the
 * registry lists a version, deletes the configuration and connection files and clears the temp
 * folder.
 */
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Entidades;
using System.Threading.Tasks;
using static Compartilhado.Servicos.UtilTratarArquivos;

namespace JRUtilitariosDeInstalacao.Subdominio.JRBackup.Servico
{
    public class DesinstaladorBackupJRServico : BaseUtilitarioJRBackup
    {
        /// <summary>
        /// Always runs, because RemoverAntigo skips removal when no version is registered, so
        /// uninstalling on a machine without the program still deletes the leftover files.
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            return true;
        }

        public override System.Collections.Generic.List<EtapaUtilitario> ObterListaDeEtapas()
        {
            return new System.Collections.Generic.List<EtapaUtilitario>() {
                new EtapaUtilitario("Iniciando instalação", 0, new Task(InicioPadrao), false),
                new EtapaUtilitario("Parando serviço", 10, new Task(PararServico), false),
                new EtapaUtilitario("Removendo versão antiga", 20, new Task(RemoverAntigo), false),
                new EtapaUtilitario("Excluindo arquivos de configuração", 80, new Task(RemoverArquivoDeConfiguracao), false),
                new EtapaUtilitario("Excluir arquivos temporários", 90, new Task(ExcluirArquivosTemporarios), false),
                new EtapaUtilitario("Finalizando", 100, new Task(FimPadrao), false)
            };
        }
    }
}
