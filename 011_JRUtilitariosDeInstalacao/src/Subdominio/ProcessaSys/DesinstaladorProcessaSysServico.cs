/*
 * Builds the uninstall steps. They restart IIS, stop and remove the site, and delete its folder,
 * with progress going 0, 20, 40, 60, 80, 100. The steps are always run.
 */
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.ProcessaSys
{
    public class DesinstaladorProcessaSysServico : BaseUtilitarioProcessaSys
    {
        #region Metodos

        /// <summary>
        /// Nothing is downloaded, so this list has no extraction step and no temporary-file step.
        /// </summary>
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            List<EtapaUtilitario> listaEtapas = new()
            {
                new EtapaUtilitario("Iniciando atualização do GSNAPI", 0, new Task(InicioPadrao)),
                new EtapaUtilitario("Reiniciar IIS", 20,new Task(ReiniciarIIS)),
                new EtapaUtilitario("Parando GSNAPI no IIS", 40, new Task(PararServicoProcessaSysnoIIS)),
                new EtapaUtilitario("Remover GSNAPI do IIS", 60, new Task(RemoverProcessaSysnoIIS)),
                new EtapaUtilitario("Excluindo pasta do GSNAPI", 80, new Task(ExcluirPastaProcessaSysnoIIS)),
                new EtapaUtilitario("Finalizando atualização GSNAPI",100, new Task(FimPadrao)),
            };

            return listaEtapas;
        }

        /// <summary>
        /// Returns true unconditionally, so the steps run whether or not an installed folder
        /// exists.
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            return true;
        }

        #endregion
    }
}
