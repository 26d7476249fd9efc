/*
 * Reads the installed GSNAPI version and creates the updater, installer or uninstaller utility for
 * GSNAPI.
 */
using System.Linq;
using Compartilhado.Servicos;
using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;

namespace JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Servico
{
    public class UtilitarioGSNAPIServico : UtilitarioBaseServico
    {
        public override string ObterVersaoInstalada()
        {
            // Only the first line of versao.txt is used; an empty file gives null from
            // FirstOrDefault, which is returned as "".
            var arquivoVersao = UtilTratarArquivos.ObterLinhasDeUmArquivoDeTexto("C:\\RALTERO\\GSNAPI\\versao.txt");
            var versao = arquivoVersao.FirstOrDefault();
            return versao ?? "";
        }

        public override IUtilitario ObterServicoAtualizacao()
        {
            return new AtualizadorGSNAPIServico();
        }

        public override IUtilitario ObterServicoInstalacao()
        {
            return new InstaladorGSNAPIServico();
        }

        public override IUtilitario ObterServicoDesinstalacao()
        {
            return new DesinstaladorGSNAPIServico();
        }
    }
}
