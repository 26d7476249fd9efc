/*
 * Installs MySQL Connector/ODBC when the registry does not list it: download the MSI, install it,
 * then delete the temp folder. ExecutarEtapas throws before any step if the driver is present,
 * then passes a console utility to VerificarInstalacao.
 */
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ConsoleMySQL;
using JRUtilitariosDeInstalacao.Subdominio.ODBC.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;
using UtilTratarErros.Dominio.Entidades;

namespace JRUtilitariosDeInstalacao.Subdominio.ODBC
{
    public class InstaladorODBCServico : BaseUtilitarioODBC
    {
        public InstaladorODBCServico() : base()
        {
        }

        public override void ExecutarEtapas()
        {
            // Throws RetornoErro rather than returning, pointing the user to update or uninstall.
            if (UtilRegedit.ObterSeProgramaEstahInstalado(Nome))
                throw new RetornoErro("ODBC já está instalado , somente é possivel atualizar ou desinstalar", 0, false);

            VerificarInstalacao(new UtilitarioConsoleMySQLServico());
            base.ExecutarEtapas();
        }

        public override bool EhParaExecutarEtapas()
        {
            // The inverse of the base check: the steps run only when the driver is absent.
            return !UtilRegedit.ObterSeProgramaEstahInstalado(Nome);
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            return new List<EtapaUtilitario>() {
                    new EtapaUtilitario("Iniciando instalação ODBC", 0,new Task( InicioPadrao),false),
                    new EtapaUtilitario("Baixando arquivos temporários", 0, new Task( BaixarArquivosTemporarios),true),
                    new EtapaUtilitario("Instalando ODBC", 50,new Task( InstalarODBC),false),
                    new EtapaUtilitario("Excluindo arquivos temporários", 90,new Task(RemoverArquivosTemporarios),false),
                    new EtapaUtilitario("Finalizando instalação ODBC", 100,new Task(FimPadrao),false)
                };
        }
    }
}
