/*
 * Gives the print service's installer, updater and uninstaller, and reports the installed version
 * from the service's Versao.txt.
 */
using System;
using System.Linq;
using Compartilhado.Servicos;
using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;

namespace JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Servico
{
    public class UtilitarioJRServicoDeImpressaoServico : UtilitarioBaseServico
    {
        public override IUtilitario ObterServicoAtualizacao()
        {
            return new AtualizadorJRServicoDeImpressaoServico();
        }

        public override IUtilitario ObterServicoDesinstalacao()
        {
            return new DesinstaladorJRServicoDeImpressaoServico();
        }

        public override IUtilitario ObterServicoInstalacao()
        {
            return new InstaladorJRServicoDeImpressaoServico();
        }

        public override string ObterVersaoInstalada()
        {
            string linha = UtilTratarArquivos.ObterLinhasDeUmArquivoDeTexto(@"C:\RALTERO\JRServicoImpressao\Versao.txt").FirstOrDefault();
            // With no version line but the old service folder present, "1.0" is reported so the
            // old install counts as installed. With neither, the result is an empty string instead
            // of null.
            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(@"C:\ServicoImpressorasJrRestaurante\") && String.IsNullOrWhiteSpace(linha))
                linha = "1.0";
            return linha ?? "";
        }
    }
}
