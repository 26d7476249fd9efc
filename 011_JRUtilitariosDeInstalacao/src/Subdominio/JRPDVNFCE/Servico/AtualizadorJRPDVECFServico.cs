/*
 * Updates an installed PDV ECF by downloading the updater executable, running it and clearing the
 * staging folder. EhParaExecutarEtapas makes the whole run depend on C:\JRSystem\ existing, so
 * these steps only apply on machines that already have the installation root.
 */
using JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using Compartilhado.Servicos;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Servico
{
    public class AtualizadorJRPDVECFServico : BaseUtilitarioJRPDVECF
    {
        public override bool EhParaExecutarEtapas()
        {
            return UtilTratarArquivos.ObterSeArquivoOUPastaExiste("C:\\JRSystem\\");
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // Each step wraps a method in a Task that has not been started; progress rises 0, 50,
            // 75, 90, 100, and only the download step shows its message.
            return new List<EtapaUtilitario>()
            {
                new EtapaUtilitario(texto: "Iniciando instalação",
                percentualConcluido: 00,
                task: new Task(InicioPadrao),
                ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Baixando atualizador",
                percentualConcluido: 50,
                task: new Task(BaixarArquivosTemporariosAtualizador),
                ehParaExibirMensagem: true),

                new EtapaUtilitario(texto: "Executando atualizador",
                percentualConcluido: 75,
                task: new Task(ExecutarAtualizador),
                ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Excluindo arquivos temporários",
                 percentualConcluido: 90,
                task: new Task(ExcluirArquivosTemporarios), ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Finalizando",
                100,
                new Task(FimPadrao),false)
            };
        }

        /// <summary>
        /// Passing "" makes the base constructor use its default ECF product name.
        /// </summary>
        public AtualizadorJRPDVECFServico() : base("") { }
    }
}
