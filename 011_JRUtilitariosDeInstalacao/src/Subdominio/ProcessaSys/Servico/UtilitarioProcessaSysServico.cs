/*
 * Hands out the ProcessaSys update, uninstall and install utilities and reports the installed
 * version read from the version file.
 */
using Compartilhado.Servicos;
using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Dominio.Constantes;
using System.Linq;

namespace JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Servico
{
    public class UtilitarioProcessaSysServico : UtilitarioBaseServico
    {
        public override IUtilitario ObterServicoAtualizacao()
        {
            return new AtualizadorProcessaSysServico();
        }

        public override IUtilitario ObterServicoDesinstalacao()
        {
            return new DesinstaladorProcessaSysServico();
        }

        public override IUtilitario ObterServicoInstalacao()
        {
            return new InstaladorProcessaSysServico();
        }

        public override string ObterVersaoInstalada()
        {
            // Takes the first line of Versao.txt; an empty file yields null. If the old folder
            // exists but no version is found, the install is reported as 1.0. Null or empty
            // becomes "", while a whitespace-only line with no old folder is returned unchanged.
            var version = UtilTratarArquivos.ObterLinhasDeUmArquivoDeTexto(ConstantesUtilitarioProcessaSys.CaminhoArquivoVersao).FirstOrDefault();

            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(ConstantesUtilitarioProcessaSys.CaminhoAntigoProcessaSisWeb) && string.IsNullOrWhiteSpace(version))
                version = "1.0";

            return string.IsNullOrEmpty(version) ? "" : version;
        }
    }
}
