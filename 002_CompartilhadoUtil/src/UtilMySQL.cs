/*
 * Runs MySQL command-line tools through the elevated batch helper. The first batch line sets
 * MYSQL_PWD, so the tool on the next line reads the password from the environment.
 */
using Compartilhado.Servicos;
using Criptografia.Dominio.Entidades;
using System.Collections.Generic;

namespace Compartilhado.Util
{
    public class UtilMySQL
    {
        public static void ExecutarReparacaoBanco(string nomeBanco)
        {
            UtilCMD.ExecutarCommandNoCmdComoAdministrator(new List<string> { "set MYSQL_PWD=SENHA_DO_MYSQL", @"c:\mysql\bin\mysqlcheck -repair " + UtilCMD.TratarArgumento(nomeBanco) + " --user=root" });
        }

        public static void ExecutarDumpBanco(string caminhoDump)
        {
            // The shell's < redirection feeds the dump file to mysql on standard input.
            UtilCMD.ExecutarCommandNoCmdComoAdministrator(new List<string> { "set MYSQL_PWD=SENHA_DO_MYSQL", @"C:\MySQL\bin\mysql.exe --user=root --host=localhost mysql < " + UtilCMD.TratarArgumento(caminhoDump) });
        }

        public static void InstalarMySQL()
        {
        }
    }
}
