using Compartilhado.Servicos;
using Criptografia.Dominio.Entidades;

namespace Compartilhado.Util
{
    public class UtilMySQL
    {
        public static void ExecutarReparacaoBanco(string nomeBanco)
        {
            UtilCMD.ExecutarCommandNoCmdComoAdministrator(@"c:\mysql\bin\mysqlcheck -repair " + UtilCMD.TratarArgumento(nomeBanco) +" --password=SENHA_DO_MYSQL --user=root");
        }

        public static void ExecutarDumpBanco(string caminhoDump)
        {
            UtilCMD.ExecutarCommandNoCmdComoAdministrator(@"C:\MySQL\bin\mysql.exe --password=SENHA_DO_MYSQL --user=root --host=localhost mysql < " + UtilCMD.TratarArgumento(caminhoDump));
        }

        public static void InstalarMySQL()
        {
        }
    }
}
