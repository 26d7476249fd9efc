/*
 * Removes MySQL Server with two shared steps: stop the service and uninstall the program, then
 * delete the Windows service. It does no console check and does not touch the data folders.
 */
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.MySQL.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.MySQL
{
    public class DesinstaladorMySQLServico : BaseUtilitarioMySQL
    {
        public DesinstaladorMySQLServico() : base() { }

        /// <summary>
        /// Always true, so the steps run whether or not the registry lists the server.
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            return true;
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            
            return new List<EtapaUtilitario>() {
                    new EtapaUtilitario("Iniciando",0,new Task(InicioPadrao),false),
                    new EtapaUtilitario("Desinstalar "+ Nome,50, new Task(DesinstalarMySQL),false),
                    new EtapaUtilitario("Remover serviço "+ Nome,75, new Task(RemoverServicoMySQL),false),
                    new EtapaUtilitario("Finalizando",100, new Task(FimPadrao),false)
                };
        }


    }
}
