/*
 * Hands out the ECF install, update and uninstall services, and reports the installed ECF version
 * read from versao.txt.
 */
using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using Compartilhado.Servicos;
using System.Linq;

namespace JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Servico
{
    public class UtilitarioJRPDVECFServico : UtilitarioBaseServico
    {
        public override IUtilitario ObterServicoAtualizacao() => new AtualizadorJRPDVECFServico();

        public override IUtilitario ObterServicoDesinstalacao() => new DesinstaladorJRPDVECFServico();

        public override IUtilitario ObterServicoInstalacao() => new InstaladorJRPDVECFServico();

        public override string ObterVersaoInstalada()
        {
            const string prefixo = "ECF";
            var linhas = UtilTratarArquivos.ObterLinhasDeUmArquivoDeTexto("C:\\JRSystem\\BIN\\JRPDV\\bin\\versao.txt");
            string retorno = "";
            // The first line has to equal "ECF" exactly and a second line has to exist; a file
            // that starts with "NFCE" or holds only one line yields "".
            if (linhas != null && linhas.Count() > 1 && linhas[0].Equals(prefixo)) retorno = linhas[1];
            return retorno;
        }
    }
}
