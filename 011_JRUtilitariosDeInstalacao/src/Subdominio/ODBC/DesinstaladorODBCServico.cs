/*
 * Uninstalls MySQL Connector/ODBC with a single real step between the standard start and finish.
 * It downloads nothing and leaves ODBC connections untouched.
 */
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ODBC.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.ODBC
{
    internal class DesinstaladorODBCServico : BaseUtilitarioODBC
    {
        public DesinstaladorODBCServico() : base()
        {
        }

        /// <summary>
        /// Runs only when the registry lists the driver, so a missing driver skips the steps.
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            return UtilRegedit.ObterSeProgramaEstahInstalado(Nome);
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            return new List<EtapaUtilitario>() {
                    new EtapaUtilitario("Iniciando desinstalação ODBC", 0,new Task( InicioPadrao),false),
                    new EtapaUtilitario("Desinstalando ODBC", 50,new Task(DesinstalarODBC),false),
                    new EtapaUtilitario("Finalizando ", 100,new Task(FimPadrao),false)
                };
        }
    }
}
