/*
 * Installs ProcessaSys. Before any step runs, ExecutarEtapas shows a connection dialog. It goes on
 * to VerificarEtapas only when the user advances. Cancelling is raised as an error and handled by
 * the shared error handler. The step list downloads, checks IIS, extracts and moves files, grants
 * folder permissions, opens a firewall rule, adds and starts the site, and deletes temporary
 * files.
 */
using Compartilhado.Util;
using Criptografia.Apresentacao;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Dominio.Entidades;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Windows;
using UtilTratarErros.Dominio.Constantes;

namespace JRUtilitariosDeInstalacao.Subdominio.ProcessaSys
{
    public class InstaladorProcessaSysServico : BaseUtilitarioProcessaSys
    {
        #region Metodos

        public override void ExecutarEtapas()
        {
            // The dialog is given a file path under C:\RALTERO\TempDownloadJR.
            ConexaoDeInstalacao telaConexao = new("RALTERO", @"C:\RALTERO\TempDownloadJR\ConexaoODBC.txt", true);
            try
            {
                ((Window)telaConexao).ShowDialog();

                // Avancar is read only after ShowDialog returns, so it reflects how the dialog was
                // closed.
                if (telaConexao.Avancar)
                    VerificarEtapas();
                else
                    throw TabelaDeErros.OperacaoCancelada;
            }
            catch (Exception exception)
            {
                // Both the cancellation and any exception from VerificarEtapas end here. The error
                // goes to the shared handler and is not passed on to the caller.
                CompartilhadoUtilTratarErros.TratarErro(exception);
            }
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            List<EtapaUtilitario> listaEtapas = new()
            {
                new EtapaUtilitario("Iniciando instalação", 0, new Task(InicioPadrao)),
                new EtapaUtilitario("Download do ProcessaSys", 0, new Task(BaixarArquivosTemporarios), true),
                new EtapaUtilitario("Verificando IIS", 70,new Task(VerificarIIS), true),
                new EtapaUtilitario("Extraindo Download", 75,new Task(ExtrairArquivos)),
                new EtapaUtilitario("Movendo arquivos", 80, new Task(MoverArquivosInstalacao)),
                new EtapaUtilitario("Criar permissão na pasta ProcessaSys", 85, new Task(CriarPermissaoNaNovaPasta)),
                new EtapaUtilitario("Liberar porta no Firewall", 87, new Task(CriarRegraNoFirewall)),
                new EtapaUtilitario("Adicionando Site ao IIS", 90, new Task(AdicionarProcessaSYSaoIIS)),
                new EtapaUtilitario("Iniciar servico ProcessaSys no IIS", 92, new Task(IniciarServicoProcessaSysnoIIS)),
                new EtapaUtilitario("Excluindo arquivos temporários", 95,new Task(ExcluirArquivosTemporarios)),
                new EtapaUtilitario("Finalizando atualização ProcessaSys",100,new Task(FimPadrao)),
            };

            return listaEtapas;
        }

        /// <summary>
        /// Always true, so installation runs even if a ProcessaSys folder already exists.
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            return true;
        }

        #endregion
    }
}
