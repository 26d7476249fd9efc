/*
 * Installs MySQL Server on a machine where the registry does not list it, using shared steps from
 * BaseUtilitarioMySQL. The steps set aside any existing C:\Mysql, install through the installer
 * console, set up root and my.ini, restart, copy the databases back from the set-aside folder and
 * open the firewall port. ExecutarEtapas checks preconditions before any step starts.
 */
using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ConsoleMySQL;
using JRUtilitariosDeInstalacao.Subdominio.MySQL.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;
using UtilTratarErros.Dominio.Entidades;

namespace JRUtilitariosDeInstalacao.Subdominio.MySQL
{
    public class InstaladorMySQLServico : BaseUtilitarioMySQL
    {
        public InstaladorMySQLServico() : base() { }

        public override void ExecutarEtapas()
        {
            // Throws RetornoErro when the server is already listed, pointing the user to update or
            // uninstall instead.
            if (UtilRegedit.ObterSeProgramaEstahInstalado(Nome))
                throw new RetornoErro("MySql já está instalado , somente é possivel atualizar ou desinstalar", 0, false);

            // Only warns and goes on. TratarPastaMysql later moves the existing folder aside, and
            // the user is asked to check afterwards that the databases were carried over.
            if(UtilTratarArquivos.ObterSeArquivoOUPastaExiste(@"C:\Mysql\"))
                System.Windows.MessageBox.Show("Foi Identificado que já existe uma pasta MySQL, após a instalção verifique se todos os bancos foram transferidos");

            // The console utility is checked before the base steps because InstalarMysql depends
            // on MySQLInstallerConsole.
            VerificarInstalacao(new UtilitarioConsoleMySQLServico());
            base.ExecutarEtapas();
        }

        public override bool EhParaExecutarEtapas()
        {
            return !UtilRegedit.ObterSeProgramaEstahInstalado(Nome);
        }

        /// <summary>
        /// Has no uninstall or repair steps because the guard above ensures nothing is installed.
        /// The firewall step appears only in this sequence.
        /// </summary>
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {            
            return new List<EtapaUtilitario>() {
                    new EtapaUtilitario("Iniciando instalação Mysql",0,new Task(InicioPadrao),false),                    
                    new EtapaUtilitario("Verificar pasta Mysql",20, new Task(TratarPastaMysql),false),
                    new EtapaUtilitario("Instalando o Mysql",30,new Task(InstalarMysql),false),
                    new EtapaUtilitario("Configurando usuário Root",40,new Task(AdicionarUsuarioRoot),false),
                    new EtapaUtilitario("Ajustando My.ini",50,new Task(EditarMyini),false),
                    new EtapaUtilitario("Reiniciar Servico",60,new Task(ReiniciarServicoMysql),false),
                    new EtapaUtilitario("Movendo pasta MysqlTemp",80,new Task(TratarPastaBackupMysql),false),
                    new EtapaUtilitario("Liberar porta no Firewall",90,new Task(CriarRegraNoFirewall),false),                    
                    new EtapaUtilitario("Finalizando instalação Mysql",100, new Task(FimPadrao),false)
                };
        }


    }
}
