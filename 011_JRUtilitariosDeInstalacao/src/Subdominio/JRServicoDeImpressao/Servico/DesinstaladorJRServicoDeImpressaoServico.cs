/*
 * Defines the uninstall sequence for the print service utility as six steps, each built from a
 * base-class method wrapped in an unstarted Task and given a progress value. The steps stop the
 * service, remove it, delete the temporary files and then delete the installed files, between the
 * shared start and end steps. EhParaExecutarEtapas always returns true, so the step list is
 * offered whether or not anything is installed.
 */
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.JRServicosDeImpressoras.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Subdominio.JRServicosDeImpressoras.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;
using static Compartilhado.Servicos.UtilTratarArquivos;
using static Compartilhado.Util.UtilCMD;
using static JRUtilitariosDeInstalacao.Subdominio.JRServicosDeImpressoras.Dominio.Constantes.ConstantesUtilitarioJRServicoDeImpressao;

namespace JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Servico
{
    public class DesinstaladorJRServicoDeImpressaoServico : BaseUtilitarioJRServicoDeImpressao
    {
        public override bool EhParaExecutarEtapas()
        {
            return true;
        }

        /// <summary>
        /// Progress values rise from 0 to 100 in steps of 20 in list order, so a new step must be
        /// given a value between its neighbours. The service is stopped before it is removed, and
        /// both happen before any file is deleted.
        /// </summary>
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            List<EtapaUtilitario> listaDeEtapas = new List<EtapaUtilitario>
            {
                new EtapaUtilitario($"Iniciando",0                            ,new Task(InicioPadrao                 ), false),
                new EtapaUtilitario("Parando serviço",20           , new Task(PararServico                ), false),
                new EtapaUtilitario("Removendo serviço",40          , new Task(RemoverServico              ), false),
                new EtapaUtilitario("Excluindo arquivos temporários",60                 , new Task(ExcluirArquivosTemporarios  ), false),
                new EtapaUtilitario("Excluindo arquivos instalados",80                  , new Task(ExcluirArquivosInstalados   ), false),
                new EtapaUtilitario($"Finalizando",100                        , new Task(base.FimPadrao                   ), false)
            };
            return listaDeEtapas;
        }
    }
}
