/*
 * Replaces an installed MySQL Connector/ODBC. It downloads the MSI, uninstalls the current driver,
 * installs the new one, re-adds the ODBC connections read from the registry, and deletes the temp
 * folder. It runs only when the registry lists Nome, and ExecutarEtapas first passes a console
 * utility to VerificarInstalacao.
 */
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ConsoleMySQL;
using JRUtilitariosDeInstalacao.Subdominio.ODBC.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.ODBC
{
    public class AtualizadorODBCServico : BaseUtilitarioODBC
    {
        public AtualizadorODBCServico() : base()
        {
        }

        public override bool EhParaExecutarEtapas()
        {
            return UtilRegedit.ObterSeProgramaEstahInstalado(Nome);
        }

        public override void ExecutarEtapas()
        {
            VerificarInstalacao(new UtilitarioConsoleMySQLServico());  
            base.ExecutarEtapas();
        }

        /// <summary>
        /// The download comes before the uninstall, so the new MSI is on disk before the old driver
        /// is removed. Connections are re-added only after InstalarODBC.
        /// </summary>
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            return new List<EtapaUtilitario>() {
                    new EtapaUtilitario("Iniciando desinstalação ODBC", 0,new Task(InicioPadrao),false),
                    new EtapaUtilitario("Baixando arquivos temporários", 0, new Task( BaixarArquivosTemporarios),true),
                    new EtapaUtilitario("Desinstalando ODBC", 30,new Task(DesinstalarODBC),false),
                    new EtapaUtilitario("Instalando ODBC", 60,new Task(InstalarODBC),false),
                    new EtapaUtilitario("Atualizando conexoes ODBC", 70, new Task( AtualizarConexoesOdbc),false),
                    new EtapaUtilitario("Excluindo arquivos temporários", 90, new Task( RemoverArquivosTemporarios),false),
                    new EtapaUtilitario("Finalizando ", 100,new Task(FimPadrao),false)
                };
        }
    }
}
