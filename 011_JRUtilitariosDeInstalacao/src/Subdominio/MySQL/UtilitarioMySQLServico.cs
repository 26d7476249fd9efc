using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using JRUtilitariosDeInstalacao.Subdominio.ConsoleMySQL.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Subdominio.ODBC.Dominio.Constantes;

namespace JRUtilitariosDeInstalacao.Subdominio.MySQL
{
    public class UtilitarioMySQLServico : UtilitarioBaseServico
    {
        /// <summary>
        /// Retorna o Utilitario Upar o Mysql
        /// </summary>
        public override IUtilitario ObterServicoAtualizacao() => new AtualizadorMySQLServico();

        /// <summary>
        /// Retorna o Utilitario para desinstalar o Mysql
        /// </summary>
        public override IUtilitario ObterServicoDesinstalacao() => new DesinstaladorMySQLServico();

        /// <summary>
        /// Retorna o Utilitario para instalar o Mysql
        /// </summary>
        public override IUtilitario ObterServicoInstalacao() => new InstaladorMySQLServico();

        public override string ObterVersaoInstalada()
        {
            return UtilRegedit.ObterVersaoProgramaInstaladoPeloRegedit(ConstantesUtilitarioMySQL.Nome);
        }
    }
}
