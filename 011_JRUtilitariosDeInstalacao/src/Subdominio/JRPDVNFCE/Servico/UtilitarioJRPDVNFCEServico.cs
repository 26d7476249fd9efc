/*
 * Hands out the NFCE services and reads the version from the same versao.txt as the ECF utility;
 * the two prefixes differ, so at most one of the two utilities reports a version.
 */
using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using Compartilhado.Servicos;
using System.Linq;

namespace JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Servico
{
    public class UtilitarioJRPDVNFCEServico : UtilitarioBaseServico
    {
        public override IUtilitario ObterServicoAtualizacao() => new AtualizadorJRPDVNFCEServico();

        public override IUtilitario ObterServicoDesinstalacao() => new DesinstaladorJRPDVNFCEServico();

        public override IUtilitario ObterServicoInstalacao() => new InstaladorJRPDVNFCEServico();

        public override string ObterVersaoInstalada()
        {
            const string prefixo = "NFCE";
            var linhas = UtilTratarArquivos.ObterLinhasDeUmArquivoDeTexto("C:\\JRSystem\\BIN\\JRPDV\\bin\\versao.txt");
            string retorno = "";
            // For a file whose lines are NFCE and then 2.0 this returns 2.0; a null result or a
            // single line leaves the empty string.
            if (linhas != null && linhas.Count() > 1 && linhas[0].Equals(prefixo)) retorno = linhas[1];
            return retorno;
        }
    }
}
