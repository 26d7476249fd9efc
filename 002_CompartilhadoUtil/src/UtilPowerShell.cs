/*
 * Runs PowerShell scripts in the current process to create Windows services and 32-bit ODBC data
 * sources that use a MySQL driver. Every value put into a script first passes through CitarValor,
 * which turns it into a single-quoted literal. The driver name comes from the registry's list of
 * ODBC drivers. The connection details come either from the stored connection file or from a DSN
 * object.
 */
using Compartilhado.Dominio.Entidades;
using System;
using System.Linq;
using System.Management.Automation;
using System.Management.Automation.Runspaces;

namespace Compartilhado.Util
{
    public class UtilPowerShell
    {
        public static void ExecutarComando(string comando)
        {
            try
            {
                // Exceptions thrown while the script is created or run go to the shared error
                // handler instead of to the caller.
                PowerShell instance = PowerShell.Create();
                instance.AddScript(comando);
                var results = instance.Invoke();
            }
            catch (Exception ex)
            {
                CompartilhadoUtilTratarErros.TratarErro(ex);
            }
        }

        /// <summary>
        /// Wraps the value in single quotes and doubles every single-quote mark, including the
        /// typographic ones PowerShell also treats as quotes, so the value stays one literal.
        /// Example: O'Neil becomes 'O''Neil', and null becomes ''.
        /// </summary>
        private static string CitarValor(object valor)
        {
            string texto = Convert.ToString(valor) ?? "";
            return "'" + texto.Replace("'", "''").Replace("\u2018", "\u2018\u2018").Replace("\u2019", "\u2019\u2019").Replace("\u201A", "\u201A\u201A").Replace("\u201B", "\u201B\u201B") + "'";
        }

        public static void AdicionarServicoNoWindows(string nome, string caminhoExecutavel)
        {
            ExecutarComando("New-Service -Name "+CitarValor(nome)+" -BinaryPathName "+CitarValor(caminhoExecutavel)+" -Description "+CitarValor(nome)+" -DisplayName "+CitarValor(nome)+" -StartupType Automatic");
        }

        public static void AdicionarConexaoODBC(string nomeConexao,string caminho = @".\ConexaoODBC.txt",bool DSNComoUsuario = true)
        {
            // Uses the first registered driver whose name contains MySQL; if there is none, the
            // method does nothing.
            string driverODBC = UtilRegedit.ObterListaDeDriversODBC().Where(i => i.Contains("MySQL")).ToList().FirstOrDefault();
            if (driverODBC != null)
            {
                Criptografia.Dominio.Entidades.ConexaoODBC conexao = UtilCriptografia.ObterConexaoBanco(caminho);
                ExecutarComando("Add-OdbcDsn -Name " + CitarValor(nomeConexao) + " -DriverName " + CitarValor(driverODBC) + " -Platform \"32-bit\" -DsnType \"" + (DSNComoUsuario ? "User" : "System") + "\" -SetPropertyValue @(" + CitarValor("SERVER=" + conexao.Servidor) + ", " + CitarValor("PORT=" + conexao.Porta) + ", " + CitarValor("DATABASE=" + conexao.Banco) + ", " + CitarValor("USER=" + conexao.Usuario) + ", " + CitarValor("PASSWORD=" + conexao.Senha) + ")");
            }
        }

        public static void AdicionarConexaoODBC(ConexaoODBCDSN conexaoODBCDSN)
        {
            string driverODBC = UtilRegedit.ObterListaDeDriversODBC().Where(i => i.Contains("MySQL")).ToList().FirstOrDefault();
            if (driverODBC != null)
            {
                // Removes any user DSN of the same name first, so the add that follows starts from
                // no existing entry.
                ExecutarComando("Remove-OdbcDsn -Name " + CitarValor(conexaoODBCDSN.Nome) + " -DsnType \"User\" -Platform \"32-bit\" -PassThru");
                ExecutarComando("Add-OdbcDsn -Name " + CitarValor(conexaoODBCDSN.Nome) + " -DriverName " + CitarValor(driverODBC) + " -Platform \"32-bit\" -DsnType \"User\" -SetPropertyValue @(" + CitarValor("SERVER=" + conexaoODBCDSN.servidor) + ", " + CitarValor("PORT=" + conexaoODBCDSN.porta) + ", " + CitarValor("DATABASE=" + conexaoODBCDSN.banco) + ", " + CitarValor("USER=" + conexaoODBCDSN.usuario) + ", " + CitarValor("PASSWORD=" + conexaoODBCDSN.senha) + ")");
            }
        }
    }
}
