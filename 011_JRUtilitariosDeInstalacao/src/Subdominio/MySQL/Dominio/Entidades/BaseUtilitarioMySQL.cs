/*
 * Holds the shared step methods for the MySQL Server install, update and uninstall services;
 * subclasses place them in their step lists. The folders in ConstantesUtilitarioMySQL link the
 * steps. TratarPastaMysql moves C:\Mysql to C:\MysqlBackupTemp, InstalarMysql installs a new
 * server with its data in C:\MySQL, and TratarPastaBackupMysql copies two database folders back
 * and renames the backup with a timestamp. Several steps stop and start the Windows service named
 * Mysql around file or config work.
 */
using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ODBC.Dominio.Constantes;
using System;
using System.Collections.Generic;

namespace JRUtilitariosDeInstalacao.Subdominio.MySQL.Dominio.Entidades
{
    public abstract class BaseUtilitarioMySQL:BaseUtilitario
    {
        public BaseUtilitarioMySQL() : base(ConstantesUtilitarioMySQL.Nome) { }

        /// <summary>
        /// Left empty: the server is installed by the installer console rather than from a
        /// downloaded file.
        /// </summary>
        protected override void BaixarArquivosTemporarios()
        {
        }

        #region Metodos Padrões de Instalação

        /// <summary>
        /// The service is stopped before the program is removed by Nome.
        /// </summary>
        protected void DesinstalarMySQL()
        {
            //#### PARAR O SERVIÇO
            UtilCMD.DefinirStatusDoServico("Mysql", false);
            UtilCMD.RemoverPrograma(Nome);
        }

        protected void RemoverServicoMySQL()
        {
            UtilCMD.RemoverServicoWindows("Mysql");
        }

        /// <summary>
        /// First deletes the mysql service so the name is free for windows_service_name=MySQL.
        /// Then, in one elevated prompt, it changes to the installer folder and runs a silent
        /// install of server 5.7.38 x86 on port 3306, with install and data folders at C:\MySQL,
        /// the firewall opened and the binary log on.
        /// </summary>
        protected void InstalarMysql()
        {
            //############ APAGAR O SERVIÇO
            UtilCMD.ExecutarCommandNoCmdComoAdministrator("sc delete mysql");                        

            //############ EXECUTAR O PROGRAMA
            var lista = new List<string>()
                {
                    @"cd C:\Program Files (x86)\MySQL\MySQL Installer for Windows",
                    @"MySQLInstallerConsole community --install server;5.7.38;x86:*:type=config;open_win_firewall=true;general_log=false;bin_log=true;server_id=3306;tcp_ip=true;port=3306;root_password=ROOT_PASSWORD_PLACEHOLDER;installdir='C:\MySQL';datadir='C:\MySQL';windows_service_name=MySQL; --silent"
                };
            UtilCMD.ExecutarCommandNoCmdComoAdministrator(lista);
        }

        /// <summary>
        /// MYSQL_PWD is set in the same prompt so the mysql client logs in as root without asking.
        /// AtualizarUsuarioRoot.sql is then fed into the mysql database. The server must already be
        /// installed and running.
        /// </summary>
        protected void AdicionarUsuarioRoot()
        {            
            List<string> lista = new List<string>() { "set MYSQL_PWD=ROOT_PASSWORD_PLACEHOLDER", @"C:\MySQL\bin\mysql.exe --user=root --host=localhost mysql < C:\JRPDV\JRPainel\BancosOriginais\AtualizarUsuarioRoot.sql" };
            UtilCMD.ExecutarCommandNoCmdComoAdministrator(lista);
        }

        /// <summary>
        /// Rewrites sql-mode in [mysqld] without "ONLY_FULL_GROUP_BY,". For example,
        /// "ONLY_FULL_GROUP_BY,STRICT_TRANS_TABLES" becomes "STRICT_TRANS_TABLES". The match
        /// includes the comma, so the entry is kept when it is last in the list. slow-query-log is
        /// also set to 0.
        /// </summary>
        protected void EditarMyini()
        {
            var dir = @"C:\MySQL\my.ini";
            var secao = "mysqld";
            var key = "sql-mode";
            var retornoEditado = UtilTratarArquivoIni.ObterPropriedadeDaIni(dir, secao, key);

            UtilTratarArquivoIni.GravarPropriedadeDaIni(dir, secao, key, retornoEditado.Replace("ONLY_FULL_GROUP_BY,", ""));
            UtilTratarArquivoIni.GravarPropriedadeDaIni(dir, secao, "slow-query-log", "0");
        }

        /// <summary>
        /// Does nothing when C:\Mysql is absent. Otherwise the folder is moved to the backup path,
        /// and the original path is then deleted so the install starts on an empty folder.
        /// </summary>
        protected void TratarPastaMysql()
        {
            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(ConstantesUtilitarioMySQL.CaminhoInstalacao))
            {
                UtilTratarArquivos.MoverPasta(ConstantesUtilitarioMySQL.CaminhoInstalacao, ConstantesUtilitarioMySQL.CaminhoBackup).Wait();
                UtilTratarArquivos.ExcluirPasta(ConstantesUtilitarioMySQL.CaminhoInstalacao).Wait();
            }
        }
        /// <summary>
        /// Stops and then starts the service, in that order, so the server restarts with the edited
        /// my.ini.
        /// </summary>
        protected void ReiniciarServicoMysql()
        {
            UtilCMD.DefinirStatusDoServico("Mysql", false);
            UtilCMD.DefinirStatusDoServico("Mysql", true);
        }
        /// <summary>
        /// With the service stopped, copies the two database folders from the backup into the new
        /// data folder. It then renames the backup to C:\MysqlBackup followed by yyyyMMdd_HHmmss,
        /// so C:\MysqlBackupTemp no longer exists for a later run. Finally it starts the service
        /// again.
        /// </summary>
        protected void TratarPastaBackupMysql()
        {
            //########## PAUSAR SERVIÇO PARA COPIAR/COLAR

            UtilCMD.DefinirStatusDoServico("Mysql", false);
            UtilTratarArquivos.CopiarPasta(@"C:\MysqlBackupTemp\data\raltero\", @"C:\Mysql\data\raltero\").Wait();
            UtilTratarArquivos.CopiarPasta(@"C:\MysqlBackupTemp\data\ecf\", @"C:\Mysql\data\ecf\").Wait();
            UtilTratarArquivos.MoverPastaSimples(@"C:\MysqlBackupTemp\", $@"C:\MysqlBackup{DateTime.Now:yyyyMMdd_HHmmss}\");
            //########## INICIAR PROGRAMA PARA TRAZER A ATUALIZAÇÃO
            UtilCMD.DefinirStatusDoServico("Mysql", true);
        }

        protected void CriarRegraNoFirewall()
        {
            // Opens port 3306, the same port set in the InstalarMysql command.
            UtilCMD.LiberarPortaNoFireWall(3306);
        }

        /// <summary>
        /// Each database is repaired only when its data folder exists. A new install without
        /// restored data therefore skips the repair.
        /// </summary>
        protected void ExecutarReparacaoBanco()
        {
            //########## FAZER O REPARO DO BANCO DE DADOS 
            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(@"C:\Mysql\data\raltero\"))
                UtilMySQL.ExecutarReparacaoBanco("RALTERO");

            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(@"C:\Mysql\data\ecf\"))
                UtilMySQL.ExecutarReparacaoBanco("ECF");
        }


        #endregion
    }
}
