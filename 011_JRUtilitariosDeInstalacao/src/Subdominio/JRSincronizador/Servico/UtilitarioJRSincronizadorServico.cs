/*
 * Entry point for the sincronizador utility. It creates the update, install and uninstall services
 * on demand and reads the installed version.
 */
using Compartilhado.Servicos;
using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Dominio.Constantes;
using System.Linq;

namespace JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Servico
{
    public class UtilitarioJRSincronizadorServico : UtilitarioBaseServico
    {
        public override IUtilitario ObterServicoAtualizacao() => new AtualizadorJRSincronizadorServico();

        public override IUtilitario ObterServicoInstalacao() => new InstaladorJRSincronizadorServico();

        public override IUtilitario ObterServicoDesinstalacao() => new DesinstalacaoJRSincronizador();

        public override string ObterVersaoInstalada()
        {
            // Takes only the first line of versao.txt. An empty file gives null, which becomes an
            // empty string.
            var versaoInstalada = UtilTratarArquivos.ObterLinhasDeUmArquivoDeTexto(ConstantesJRSincronizadorUtilitario.CaminhoArquivoVersao).FirstOrDefault();
            return versaoInstalada ?? "";
        }
    }
}
