/*
 * Installs the MySQL installer console as a list of steps run by BaseUtilitario.
 * ObterListaDeEtapas returns each step with a label, a progress percent, an unstarted Task
 * wrapping one method, and a flag that is true only for the download step. Data flows through
 * DownloadCaminho: the MSI and the zipped launcher folder are downloaded there, the MSI is
 * installed, the zip is extracted next to it, and the extracted folder is moved into the install
 * folder. The download folder is then deleted. The MySQL and ODBC services pass a new instance of
 * this class to VerificarInstalacao before running their own steps.
 */
using Compartilhado.Dominio.Entidades;
using Compartilhado.Dominio.Enumeraveis;
using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ConsoleMySQL.Dominio.Constantes;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.ConsoleMySQL
{
    public class UtilitarioConsoleMySQLServico : BaseUtilitario
    {
        #region CONSTRUTORES

        public UtilitarioConsoleMySQLServico() : base(ConstantesUtilitarioConsoleMySQL.Nome) { }

        #endregion

        /// <summary>
        /// Returns false only when the install folder exists and already holds
        /// ConnectorCPPClient.zip. A missing folder, or a folder without that file, means the steps
        /// must run.
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(ConstantesUtilitarioConsoleMySQL.CaminhoInstalacaoConsoleMysql))
            {
                if(UtilTratarArquivos.ObterSeArquivoOUPastaExiste(ConstantesUtilitarioConsoleMySQL.CaminhoInstalacaoConsoleMysql +"ConnectorCPPClient.zip"))
                    return false;
                else
                    return true;
            }
            else
                return true;
        }

        /// <summary>
        /// Steps run in list order and their percentages rise from 0 to 100. The Task objects are
        /// created cold, so starting them is left to the base class. The extract and move steps
        /// must stay after InstalarConsoleMySql, and the deletion must stay after the move.
        /// </summary>
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            return new List<EtapaUtilitario>() {
                    new EtapaUtilitario("Iniciando instalação console Mysql",0, new Task(InicioPadrao),false),
                    new EtapaUtilitario("Baixando arquivos temporários",0,new Task( BaixarArquivosTemporarios),true),
                    new EtapaUtilitario("Removendo instalação anterior",45, new Task(RemovendoInstalacaoAnterior),false),
                    new EtapaUtilitario("Instalando depedencias",50,new Task( InstalarDependencias),false),
                    new EtapaUtilitario("Instalando o Console Mysql",60,new Task( InstalarConsoleMySql),false),
                    new EtapaUtilitario("Descompactando pasta atualizada",70, new Task(DescompactarPastaAtualizada),false),
                    new EtapaUtilitario("Movendo pasta atualizada para o diretório",80,new Task(MoverPastaAtualizada),false),
                    new EtapaUtilitario("Excluindo arquivos temporários",90, new Task( RemoverArquivoTemporario),false),
                    new EtapaUtilitario("Finalizando instalação console Mysql",100, new Task(FimPadrao),false)
                };
        }


        /// <summary>
        /// Removes the program by the fixed name "MySQL Installer", not by Nome.
        /// </summary>
        private void RemovendoInstalacaoAnterior()
        {
            UtilCMD.RemoverPrograma("MySQL Installer");
        }

        /// <summary>
        /// Extracts the zip from the second download in BaixarArquivosTemporarios into
        /// DownloadCaminho\MySQLInstallerLauncher\.
        /// </summary>
        private void DescompactarPastaAtualizada()
        {
            UtilTratarArquivos.ExtrairArquivoZip(ConstantesUtilitarioConsoleMySQL.DownloadCaminho + ConstantesUtilitarioConsoleMySQL.NomePastaAtualizadaCompactada, ConstantesUtilitarioConsoleMySQL.DownloadCaminho + ConstantesUtilitarioConsoleMySQL.NomePastaAtualizadaDescompactada);
        }

        /// <summary>
        /// Wait blocks until the asynchronous move ends. Without it, RemoverArquivoTemporario could
        /// delete the download folder while the move still reads from it.
        /// </summary>
        private void MoverPastaAtualizada()
        {
            UtilTratarArquivos.MoverPasta(ConstantesUtilitarioConsoleMySQL.DownloadCaminho + ConstantesUtilitarioConsoleMySQL.NomePastaAtualizadaDescompactada, ConstantesUtilitarioConsoleMySQL.CaminhoInstalacaoConsoleMysql).Wait();
        }






        #region Metodos Padrões de Instalação
        protected override void BaixarArquivosTemporarios()
        {
            // Both files go into the same DownloadCaminho folder, which RemoverArquivoTemporario
            // later deletes as a whole.
            BaixarArquivos(ConstantesJRUtilitario.ObterURLdoInstalador("MYSQL CONSOLE"), ConstantesUtilitarioConsoleMySQL.DownloadCaminho + ConstantesUtilitarioConsoleMySQL.NomeInstalador, 20, 0);
            BaixarArquivos(ConstantesJRUtilitario.ObterURLdoInstalador("AT MYSQL"), ConstantesUtilitarioConsoleMySQL.DownloadCaminho + ConstantesUtilitarioConsoleMySQL.NomePastaAtualizadaCompactada, 40, 20);
        }

       

        /// <summary>
        /// Runs four Visual C++ redistributable installers, in this order, with empty arguments.
        /// They are taken from a fixed local folder, so they must already be there.
        /// </summary>
        protected void InstalarDependencias()
        {
            MetodosPublicos.ExecutarPrograma(@"C:\JRPDV\JRPainel\instaladores\VC_redist.x86.exe", "");
            MetodosPublicos.ExecutarPrograma(@"C:\JRPDV\JRPainel\instaladores\VC_redist.x64.exe", "");
            MetodosPublicos.ExecutarPrograma(@"C:\JRPDV\JRPainel\instaladores\vcredist_x86.exe", "");
            MetodosPublicos.ExecutarPrograma(@"C:\JRPDV\JRPainel\instaladores\vcredist_x64.exe", "");
        }

        private void InstalarConsoleMySql()
        {
              // Installs the MSI downloaded by BaixarArquivosTemporarios with no extra arguments.
              MetodosPublicos.InstalarSoftware(TipoInstalacao.MSI, ConstantesUtilitarioConsoleMySQL.DownloadCaminho + ConstantesUtilitarioConsoleMySQL.NomeInstalador, "");
        }

        protected void RemoverArquivoTemporario()
        {
            // Deletes the whole download folder, including the MSI, the zip and what is left of
            // the extraction.
            UtilTratarArquivos.ExcluirPasta(ConstantesUtilitarioConsoleMySQL.DownloadCaminho).Wait();
        }

        /// <summary>
        /// Runs both lines in one elevated command prompt. The cd line sets the working folder so
        /// the second line finds the launcher exe.
        /// </summary>
        internal void IniciarMysqlConsole()
        {
            var lista = new List<string>()
                {
                    @"cd C:\Program Files (x86)\MySQL\MySQL Installer for Windows",
                    @"MySQLInstallerLauncher.exe  community"
                };
            UtilCMD.ExecutarCommandNoCmdComoAdministrator(lista);
        }


        #endregion
    }
}
