/*
 * Hands out the RALTERO update, uninstall and install utilities and reads the installed version
 * from the first line of the file at CaminhoSobre.
 */
using Compartilhado.Servicos;
using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Servico;
using JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Servico;
using System.Linq;

namespace JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Servico
{
    public class UtilitarioRALTEROServico : UtilitarioBaseServico
    {
        public override IUtilitario ObterServicoAtualizacao()
        {
            return new AtualizadorRALTEROServico();
        }

        public override IUtilitario ObterServicoDesinstalacao()
        {
            return new DesinstaladorRALTEROServico();
        }

        public override IUtilitario ObterServicoInstalacao()
        {
            return new InstaladorRALTEROServico();
        }

        public override string ObterVersaoInstalada()
        {
            string versaoInstalada = "";

            var linhasDoArquivo = UtilTratarArquivos.ObterLinhasDeUmArquivoDeTexto(ConstantesUtilitarioRALTERO.CaminhoSobre);

            // Parsing only happens when the file has at least two lines; a one-line or empty file
            // gives "". Otherwise the text before the first comma of line one is trimmed, so "
            // 4.7.2 , x" gives "4.7.2".
            if(linhasDoArquivo.Count() > 1)
            {
                var informacaoSobre = linhasDoArquivo[0].Split(',');

                versaoInstalada = informacaoSobre[0].Trim();
            }

            return versaoInstalada;
        }
    }
}
