/*
 * Uninstall sequence for the sincronizador: it stops the service, removes it and deletes the
 * install folder. EhParaExecutarEtapas always returns true.
 */
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;
using static Compartilhado.Servicos.UtilTratarArquivos;
using static Compartilhado.Util.UtilCMD;

namespace JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Servico
{
    public class DesinstalacaoJRSincronizador : BaseUtilitarioJRSincronizador
    {

        public override bool EhParaExecutarEtapas()
        {
            return true;
        }

        /// <summary>
        /// The folder is deleted only after the service has been stopped and removed, so the
        /// running executable no longer holds its files.
        /// </summary>
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            var Etapas = new List<EtapaUtilitario>
            {
                new EtapaUtilitario($"Iniciando atualização do {ConstantesJRSincronizadorUtilitario.Nome}", 0    ,new Task(InicioPadrao                 ), false),
                new EtapaUtilitario($"Parando serviço {ConstantesJRSincronizadorUtilitario.Nome}", 10     , new Task(PararServico               ), false),
                new EtapaUtilitario($"Removendo serviço {ConstantesJRSincronizadorUtilitario.Nome}", 80     , new Task(RemoverServido               ), false),
                new EtapaUtilitario($"Removendo pasta", 90     , new Task(ExluirPasta               ), false),
                new EtapaUtilitario($"Finalizando  atualização {ConstantesJRSincronizadorUtilitario.Nome}",100 , new Task(base.FimPadrao                    ), false)
            };

            return Etapas;
        }
    }
}
