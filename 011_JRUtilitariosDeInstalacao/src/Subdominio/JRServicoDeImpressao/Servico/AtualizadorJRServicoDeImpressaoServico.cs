/*
 * Updates an installed print service. It runs only when either the new service folder or the old
 * one exists. When the old folder is present, it picks a sequence that stops and removes the old
 * service, backs up its configuration the old way, and then registers a new service. Otherwise it
 * stops the existing service, backs up the printer configuration, extracts and moves the new
 * files, and restarts the service. In both lists the numeric value climbs from 0 to 100, only the
 * download step passes the extra true flag, and each Task is created unstarted.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Compartilhado.Servicos;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.JRServicosDeImpressoras.Dominio.Entidades;

namespace JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Servico
{
    public class AtualizadorJRServicoDeImpressaoServico : BaseUtilitarioJRServicoDeImpressao
    {
        public override bool EhParaExecutarEtapas()
        {
            return UtilTratarArquivos.ObterSeArquivoOUPastaExiste(@"C:\RALTERO\JRServicoImpressao\") ||
            UtilTratarArquivos.ObterSeArquivoOUPastaExiste(@"C:\ServicoImpressorasJrRestaurante\");
        }
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // If the old folder exists, the old-service sequence is used even when the new folder
            // also exists.
            if(UtilTratarArquivos.ObterSeArquivoOUPastaExiste(@"C:\ServicoImpressorasJrRestaurante\"))
                return ObterEtapasServicoAntigo();

            return new List<EtapaUtilitario>
                   {
                       new EtapaUtilitario("Iniciando", 0, new Task(InicioPadrao)),
                       new EtapaUtilitario("Baixando arquivos", 0, new Task(BaixarArquivosTemporarios),true),
                       new EtapaUtilitario("Parando serviço", 50, new Task(PararServico)),
                       new EtapaUtilitario("Movendo arquivos Inicial", 50, new Task(MoverArquivoBackupConfiguracaoImpressora)),
                       new EtapaUtilitario("Extraindo arquivos", 60, new Task(ExtrairArquivosTemporarios)),
                       new EtapaUtilitario("Movendo arquivos", 70, new Task(MoverArquivoAtualizacao)),
                       new EtapaUtilitario("Iniciando serviço", 80, new Task(IniciarServico)),
                       new EtapaUtilitario("Excluindo arquivos temporários", 90, new Task(ExcluirArquivosTemporarios)),
                       new EtapaUtilitario("Finalizando", 100, new Task(FimPadrao))
                   };
        }

        /// <summary>
        /// Unlike the other list, this one must register the service before starting it, because
        /// the old service has just been removed.
        /// </summary>
        private List<EtapaUtilitario> ObterEtapasServicoAntigo()
        {
            return new List<EtapaUtilitario>
                   {
                       new EtapaUtilitario("Iniciando", 0, new Task(InicioPadrao)),
                       new EtapaUtilitario("Baixando arquivos", 0, new Task(BaixarArquivosTemporarios),true),
                       new EtapaUtilitario("Parando serviço antigo", 50, new Task(PararServicoAntigo)),
                       new EtapaUtilitario("Remover serviço antigo", 50, new Task(RemoverServicoAntigo)),
                       new EtapaUtilitario("Movendo arquivos Inicial", 60, new Task(MoverArquivoBackupConfiguracaoImpressoraAntigo)),
                       new EtapaUtilitario("Extraindo arquivos", 60, new Task(ExtrairArquivosTemporarios)),
                       new EtapaUtilitario("Movendo arquivos", 70, new Task(MoverArquivoAtualizacao)),
                       new EtapaUtilitario("Criando serviço", 70, new Task(RegistrarServico)),
                       new EtapaUtilitario("Iniciando serviço", 80, new Task(IniciarServico)),
                       new EtapaUtilitario("Excluindo arquivos temporários", 90, new Task(ExcluirArquivosTemporarios)),
                       new EtapaUtilitario("Finalizando", 100, new Task(FimPadrao))
                   };
        }
    }
}
