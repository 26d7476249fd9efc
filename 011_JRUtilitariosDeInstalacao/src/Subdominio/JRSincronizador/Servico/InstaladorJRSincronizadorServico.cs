/*
 * Installer for the sincronizador. It overrides ExecutarEtapas to show the configuration dialog
 * before any step runs. If the user confirms, the dialog has already written .\Config.ini, which a
 * later step moves into the install folder. Cancelling throws OperacaoCancelada, which is caught
 * here like any other error and passed to the shared error handler. The steps download the
 * package, check the desktop runtime, extract and move the files, then register and start the
 * service.
 */
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Configuracao.Apresentacao;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;
using UtilTratarErros.Dominio.Constantes;
using static Compartilhado.Util.UtilCoreDesktopRunTime;
using static Compartilhado.Util.UtilCMD;
using static Compartilhado.Servicos.UtilTratarArquivos;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using System.Windows;

namespace JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Servico
{
    public class InstaladorJRSincronizadorServico : BaseUtilitarioJRSincronizador
    {
        public override void ExecutarEtapas()
        {
            #region Configuração
            var configuracaoDialog = new JanelaConfiguracao();
            try
            {
                configuracaoDialog.ShowDialog();
                // Avancar is true only after the dialog saved a valid configuration, so
                // VerificarEtapas never runs with an unsaved one.
                if(configuracaoDialog.Avancar)
                    VerificarEtapas();
                else
                    throw TabelaDeErros.OperacaoCancelada;
            }
            catch(System.Exception ex)
            {
                Compartilhado.Util.CompartilhadoUtilTratarErros.TratarErro(ex);
            }
            #endregion
        }
        #region Instalação
        /// <summary>
        /// The runtime check precedes extraction, and the service is registered only after the
        /// executable has been moved to the path AdicionarServico points to.
        /// </summary>
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            var Etapas = new List<EtapaUtilitario>
            {
                new EtapaUtilitario($"Iniciando instalação", 0                         ,new Task(InicioPadrao                 ), false),
                new EtapaUtilitario($"Baixando {ConstantesJRSincronizadorUtilitario.Nome}", 0                     , new Task(BaixarArquivosTemporarios  ), true),
                new EtapaUtilitario("Verificando Core Desktop"                           , 70                   , new Task(VerificarCore              ), false),
                new EtapaUtilitario("Extraindo para pasta temporária"                   , 75                   , new Task(ExtrairArquivos            ), false),
                new EtapaUtilitario("Movendo arquivos para RALTERO"                          , 80                   , new Task(MoverArquivosParaAPastaDoRALTERO), false),
                new EtapaUtilitario($"Adicionando o serviço {ConstantesJRSincronizadorUtilitario.Nome}", 85     , new Task(AdicionarServico            ), false),
                new EtapaUtilitario($"Iniciando o serviço {ConstantesJRSincronizadorUtilitario.Nome}",90     , new Task(IniciarServico              ), false),
                new EtapaUtilitario("Excluindo arquivos temporários"                    , 95                   , new Task(ExcluindoArquivosTemporarios), false),
                new EtapaUtilitario("Finalizando instalação"                            ,100                   , new Task(base.FimPadrao                 ), false)
            };

            return Etapas;
        }

        /// <summary>
        /// Always true, unlike the updater, so installing does not depend on the install folder
        /// being absent.
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            return true;
        }

        #endregion

    }
}
