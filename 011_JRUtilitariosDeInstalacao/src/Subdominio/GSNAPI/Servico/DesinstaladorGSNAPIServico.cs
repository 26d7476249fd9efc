/*
 * Uninstalls GSNAPI. After restarting IIS, it stops the GSNAPI site, removes it from IIS and then
 * deletes its folder.
 */
using JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;
using JRUtilitariosDeInstalacao.Dominio.Entidades;

namespace JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Servico
{
    public class DesinstaladorGSNAPIServico : BaseUtilitarioGSNAPI
    {
        public override bool EhParaExecutarEtapas()
        {
            return true;
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // Order matters: the site is stopped before it is removed, and removed before its
            // folder is deleted. The numbers are the progress percentages reported for each step.
            return new List<EtapaUtilitario>
            {
                new EtapaUtilitario("Iniciando atualização do GSNAPI", 0, new Task(InicioPadrao), false),
                new EtapaUtilitario("Reiniciando IIS", 60, new Task(ReiniciarIIS), false),
                new EtapaUtilitario("Parando GSNAPI no IIS", 70, new Task(PararServicoGSNAPInoIIS), false),
                new EtapaUtilitario("Remover GSNAPI do IIS", 80, new Task(RemoverGSNAPInoIIS), false),
                new EtapaUtilitario("Excluindo pasta do GSNAPI", 90, new Task(ExcluirPastaGSNAPI), false),
                new EtapaUtilitario("Finalizando atualização GSNAPI", 100, new Task(FimPadrao), false)
            };
        }
    }
}
