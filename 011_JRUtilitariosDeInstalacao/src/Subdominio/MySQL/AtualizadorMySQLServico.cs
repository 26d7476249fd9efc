/*
 * Replaces an installed MySQL Server while keeping its data, using steps from BaseUtilitarioMySQL.
 * The steps stop and uninstall the server and remove its service, move C:\Mysql aside, install a
 * new server through the installer console, and set up root and my.ini. They then restart the
 * service, copy the databases back and repair them. ExecutarEtapas first hands a console utility
 * to VerificarInstalacao and then runs the base sequence. EhParaExecutarEtapas allows a run only
 * when the registry lists Nome.
 */
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ConsoleMySQL;
using JRUtilitariosDeInstalacao.Subdominio.MySQL.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.MySQL
{
    public class AtualizadorMySQLServico : BaseUtilitarioMySQL
    {
        public AtualizadorMySQLServico() : base() { }

        /// <summary>
        /// The console check comes first because InstalarMysql runs MySQLInstallerConsole from the
        /// console's install folder.
        /// </summary>
        public override void ExecutarEtapas()
        {
            VerificarInstalacao(new UtilitarioConsoleMySQLServico());            
            base.ExecutarEtapas();
        }

        public override bool EhParaExecutarEtapas()
        {
            return UtilRegedit.ObterSeProgramaEstahInstalado(Nome);
        }

        /// <summary>
        /// TratarPastaMysql must run before InstalarMysql, because the new server is installed into
        /// the folder it clears. TratarPastaBackupMysql must follow the restart, because it copies
        /// data back from the folder moved aside.
        /// </summary>
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {            
            return new List<EtapaUtilitario>() {
                    new EtapaUtilitario("Iniciando",0,new Task(InicioPadrao),false),
                    new EtapaUtilitario("Desinstalar "+ Nome,20, new Task(DesinstalarMySQL),false),
                    new EtapaUtilitario("Remover serviço "+ Nome,30, new Task(RemoverServicoMySQL),false),
                    new EtapaUtilitario("Verificar pasta " + Nome,40, new Task(TratarPastaMysql),false),
                    new EtapaUtilitario("Instalando o " + Nome,50,new Task(InstalarMysql),false),
                    new EtapaUtilitario("Configurando usuário Root",60,new Task(AdicionarUsuarioRoot),false),
                    new EtapaUtilitario("Ajustando My.ini",70,new Task(EditarMyini),false),
                    new EtapaUtilitario("Reiniciar Servico",75,new Task(ReiniciarServicoMysql),false),
                    new EtapaUtilitario("Movendo pasta MysqlTemp",80,new Task(TratarPastaBackupMysql),false),
                    new EtapaUtilitario("Executando reparação de banco",90,new Task(ExecutarReparacaoBanco),false),
                    new EtapaUtilitario("Finalizando",100, new Task(FimPadrao),false)
                };
        }
    }
}
