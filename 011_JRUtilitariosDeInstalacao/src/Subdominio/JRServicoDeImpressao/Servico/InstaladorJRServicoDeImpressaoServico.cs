/*
 * Installs the print service. Before any step runs it shows two modal dialogs in order: first the
 * connection dialog, then the printer list. Cancelling either one throws OperacaoCancelada, and
 * VerificarEtapas is reached only when both return with Avancar true. The steps then extract and
 * place the files, create the crypto file and the ODBC connection, register and start the service,
 * and add a firewall rule.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Criptografia.Apresentacao;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Apresentacao;
using JRUtilitariosDeInstalacao.Subdominio.JRServicosDeImpressoras.Dominio.Entidades;
using UtilTratarErros.Dominio.Constantes;

namespace JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Servico
{
    public class InstaladorJRServicoDeImpressaoServico : BaseUtilitarioJRServicoDeImpressao
    {
        public override void ExecutarEtapas()
        {
            var conexao = new ConexaoDeInstalacao("", "", true);
            // Created here, but its Loaded handler reads the saved printer list only when it is
            // shown after the connection dialog.
            ConfiguracaoImpressoras configuracaoImpressoras = new ConfiguracaoImpressoras();
            conexao.ShowDialog();
            if (!conexao.Avancar)
                throw TabelaDeErros.OperacaoCancelada;

            // On advance this window has already written the printer list to the temporary
            // download folder before VerificarEtapas runs.
            configuracaoImpressoras.ShowDialog();
            if (!configuracaoImpressoras.Avancar)
                throw TabelaDeErros.OperacaoCancelada;

            VerificarEtapas();
        }
        public override bool EhParaExecutarEtapas()
        {
            // Always true: installation is offered whether or not a previous service exists,
            // unlike the updater's folder check.
            return true;
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            return new List<EtapaUtilitario>
                   {
                       new EtapaUtilitario("Iniciando", 0, new Task(InicioPadrao)),
                       new EtapaUtilitario("Baixando arquivos", 0, new Task(BaixarArquivosTemporarios),true),
                       new EtapaUtilitario("Extraindo arquivos", 50, new Task(ExtrairArquivosTemporarios)),
                       new EtapaUtilitario("Movendo arquivos", 60, new Task(MoverArquivosParaAPastaFinal)),
                       new EtapaUtilitario("Criando arquivo cripto", 60, new Task(CriarArquivoCripto)),
                       new EtapaUtilitario("Criando conexao ODBC GSNWS", 60, new Task(CriarConexaoGSNWS)),
                       new EtapaUtilitario("Criando serviço", 70, new Task(RegistrarServico)),
                       new EtapaUtilitario("Iniciando serviço", 80, new Task(IniciarServico)),
                       new EtapaUtilitario("Liberar porta no Firewall", 90, new Task(CriarRegraNoFirewall)),
                       new EtapaUtilitario("Excluindo arquivos temporários", 90, new Task(ExcluirArquivosTemporarios)),
                       new EtapaUtilitario("Finalizando", 100, new Task(FimPadrao))
                   };
        }
    }
}
