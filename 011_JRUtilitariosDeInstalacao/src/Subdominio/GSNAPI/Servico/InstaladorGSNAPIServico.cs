/*
 * Installs GSNAPI. A connection dialog runs first, then the step list takes over. The steps
 * download and extract the package and check IIS and Hosting Core. Next they place the files, set
 * folder permission and copy the connection file. Last, they open port 9595 and register and start
 * the site in IIS.
 */
using Criptografia.Apresentacao;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Dominio.Entidades;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using Compartilhado.Servicos;
using Compartilhado.Util;
using UtilTratarErros.Dominio.Constantes;

namespace JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Servico
{
    public class InstaladorGSNAPIServico : BaseUtilitarioGSNAPI
    {
        /// <summary>
        /// Shows the ConexaoDeInstalacao dialog modally; steps run only if the user chose to go on.
        /// A cancel raises OperacaoCancelada, which the catch hands to TratarErro, so nothing
        /// reaches the caller.
        /// </summary>
        public override void ExecutarEtapas()
        {
            var dados = new ConexaoDeInstalacao("", "", true);
            try
            {
                dados.ShowDialog();
                if (dados.Avancar)
                    VerificarEtapas();
                else
                    throw TabelaDeErros.OperacaoCancelada;
            }
            catch (Exception e)
            {
                CompartilhadoUtilTratarErros.TratarErro(e);
            }
        }
        
        /// <summary>
        /// Numbers are the progress percentages reported per step; several steps share a value,
        /// such as both extraction steps at 70.
        /// </summary>
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            var retorno = new List<EtapaUtilitario>();
            retorno.Add(new EtapaUtilitario("Iniciando instalação", 0, new Task(InicioPadrao), false));
            retorno.Add(new EtapaUtilitario("Baixando GSNAPI.zip", 0, new Task(BaixarArquivosTemporarios), true));
            retorno.Add(new EtapaUtilitario("Verificação do serviço IIS do Windows", 60, new Task(VerificarIIS), false));
            retorno.Add(new EtapaUtilitario("Verificação do Hosting Core", 65, new Task(VerificarHostingCore), false));
            retorno.Add(new EtapaUtilitario("Extraindo arquivo GSNAPI.zip para a pasta do RALTERO", 70, new Task(ExtrairArquivos), false));
            // Moves the extracted GSNAPI folder into C:\RALTERO\GSNAPI\, then copies the
            // connection file from the backup location into it.
            retorno.Add(new EtapaUtilitario("Extraindo arquivo GSNAPI.zip para a pasta do RALTERO", 70, new Task(MoverArquivosFinal), false));
            // Also deletes the backup folder, so it must follow MoverArquivosFinal.
            retorno.Add(new EtapaUtilitario("Excluindo GSNAPI.zip temporário", 75, new Task(ExcluirArquivosTemporarios), false));
            retorno.Add(new EtapaUtilitario("Criando Permissão da pasta C:\\RALTERO\\GSNAPI", 80, new Task(CriarPermissaoNaNovaPasta), false));
            retorno.Add(new EtapaUtilitario("Criando arquivo cripto do ODBC", 85, new Task(CriandoArquivoCripto), false));
            retorno.Add(new EtapaUtilitario("Liberar porta no Firewall", 90, new Task(CriarRegraNoFirewall), false));
            // IIS must be running before the site is added and then started in the next two steps.
            retorno.Add(new EtapaUtilitario("Iniciando serviço IIS", 92, new Task(Util_IIS.IniciarServicoIIS), false));
            retorno.Add(new EtapaUtilitario("Adicionando GSNAPI no IIS", 92, new Task(AdicionarGSNAPIaoIIS), false));
            retorno.Add(new EtapaUtilitario("Iniciando GSNAPI no IIS", 95, new Task(AtivandoGSNAPInoIIS), false));
            retorno.Add(new EtapaUtilitario("Finalizando", 100, new Task(FimPadrao), false));

            return retorno;
        }
        public override bool EhParaExecutarEtapas()
        {
            return true;
        }
    }
}
