/*
 * Entry point for the ODBC driver. It returns a new install, update or uninstall service on each
 * call, and reads the installed version from the registry by the driver's display name.
 */
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using JRUtilitariosDeInstalacao.Subdominio.ODBC.Dominio.Entidades;

namespace JRUtilitariosDeInstalacao.Subdominio.ODBC
{
    public class UtilitarioODBCServico : UtilitarioBaseServico
    {
        public override IUtilitario ObterServicoAtualizacao() => new AtualizadorODBCServico();

        public override IUtilitario ObterServicoDesinstalacao() => new DesinstaladorODBCServico();

        public override IUtilitario ObterServicoInstalacao() => new InstaladorODBCServico();

        public override string ObterVersaoInstalada()
        {
            // This literal matches ConstantesUtilitarioODBC.Nome.
            return UtilRegedit.ObterVersaoProgramaInstaladoPeloRegedit("MySQL Connector/ODBC");
        }
    }
}
