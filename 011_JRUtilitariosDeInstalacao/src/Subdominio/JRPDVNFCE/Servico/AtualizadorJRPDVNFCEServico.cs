/*
 * Updates an installed PDV NFCE with the same step pattern as the ECF updater, but downloads and
 * runs the NFCE updater executable. The steps run only when C:\JRSystem\ exists. No constructor is
 * declared here, so the parameterless base constructor sets the NFCE product name.
 */
using JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using Compartilhado.Servicos;
using System.Collections.Generic;

namespace JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Servico
{
    public class AtualizadorJRPDVNFCEServico : BaseUtilitarioJRPDVNFCE
    {
        public override bool EhParaExecutarEtapas()
        {
            return UtilTratarArquivos.ObterSeArquivoOUPastaExiste("C:\\JRSystem\\");
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // The download has to come before AtualizarParaNFCE, which runs atnfce.exe from
            // staging, and the cleanup has to come after it because ExcluirArquivosTemporarios
            // deletes that executable.
            return new List<EtapaUtilitario>()
            {
                new EtapaUtilitario(texto: "Iniciando instalação",
                percentualConcluido: 00,
                task: new System.Threading.Tasks.Task(InicioPadrao),
                ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Baixando atualizador",
                percentualConcluido: 50,
                task: new System.Threading.Tasks.Task(BaixarArquivosTemporariosAtualizadorNFCE),
                ehParaExibirMensagem: true),

                new EtapaUtilitario(texto: "Executando atualizador",
                percentualConcluido: 75,
                task: new System.Threading.Tasks.Task(AtualizarParaNFCE),
                ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Excluindo arquivos temporários",
                 percentualConcluido: 90,
                task: new System.Threading.Tasks.Task(ExcluirArquivosTemporarios), ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Finalizando",
                100,
                new System.Threading.Tasks.Task(FimPadrao),false)
            };
        }
    }
}
