/*
 * Runs shell tasks with raised rights: the commands are written into one batch file in a fixed
 * folder on drive C, and cmd.exe runs that file with the runas verb while the caller waits for it
 * to exit. The other helpers build command lines for removing programs, deleting services,
 * registering DLLs and adding firewall rules. Outside text passes through TratarArgumento before
 * it is put into a command. Service start and stop use ServiceController directly instead of the
 * batch file. Every call rewrites the same batch file.
 */
using Compartilhado.Servicos;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceProcess;

namespace Compartilhado.Util
{
    public class UtilCMD
    {
        public static void ExecutarCommandNoCmdComoAdministrator(string comm)
        {
            // Wraps the single command in a list, so both overloads take the same batch-file path.
            ExecutarCommandNoCmdComoAdministrator(new List<string> { comm });
        }

        public static void ExecutarCommandNoCmdComoAdministrator(List<string> comm)
        {
            try
            {
                var nomeArquivo = "C:\\RALTERO\\test.bat";
                // The command list becomes the batch contents, so several commands run in one
                // elevated shell and share its environment, such as a set followed by a tool run.
                UtilTratarArquivos.CriarArquivoDeTexto("C:\\RALTERO\\","test.bat",comm);

                // /C runs the batch and then closes the shell; the quotes keep the path as one
                // argument; runas asks Windows for elevation.
                var processInfo = new ProcessStartInfo
                {
                    WindowStyle = ProcessWindowStyle.Hidden,
                    FileName = "cmd.exe",
                    CreateNoWindow = false,
                    Arguments = "/C \""+nomeArquivo+"\"",
                    Verb = "runas"
                };
                // Blocks until the shell exits, so a series of calls runs in order, for example
                // deleting a rule before adding it again.
                Process.Start(processInfo).WaitForExit();
            }
            catch (Exception ex)
            {
                // Failures, such as a declined elevation prompt, are only printed and not
                // rethrown, so the caller gets no signal.
                Console.WriteLine(ex.StackTrace.ToString());
            }
        }

        /// <summary>
        /// Removes &amp; | &lt; &gt; ^, double quotes and line breaks, so a value cannot end the
        /// command or chain another one. Null or empty input is returned unchanged. Example:
        /// "a&amp;b" becomes "ab".
        /// </summary>
        public static string TratarArgumento(string valor)
        {
            if (string.IsNullOrEmpty(valor)) return valor;
            return new string(valor.Where(c => "&|<>^\"\r\n".IndexOf(c) < 0).ToArray());
        }
       
        /// <summary>
        /// Takes the presence of the SysWOW64 folder as the sign of a 64-bit Windows.
        /// </summary>
        public static bool ObterSeWindowsEh64bits()
        {
            return UtilTratarArquivos.ObterSeArquivoOUPastaExiste("C:\\Windows\\SysWOW64");
        }

        public static void RemoverPrograma(string nome)
        {
            // cmd turns the doubled percent signs in a batch file into single ones, which gives a
            // LIKE wildcard on both sides. Single quotes are removed because they delimit the WMIC
            // string.
            ExecutarCommandNoCmdComoAdministrator(@"wmic product where (Name like '%%" + TratarArgumento(nome)?.Replace("'", "") +"%%') call uninstall /nointeractive");
        }

        public static void RemoverServicoWindows(string nome)
        {
            ExecutarCommandNoCmdComoAdministrator(@"sc delete "+TratarArgumento(nome));
        }

        /// <summary>
        /// Acts only when the service sits in the opposite settled state; a pending state, or one
        /// that already matches, leaves it alone. Each branch waits with no timeout for the target
        /// status.
        /// </summary>
        public static void DefinirStatusDoServico(string nomeServico,bool novoEstado)
        {
            ServiceController svc = new ServiceController { ServiceName = nomeServico };

            if (novoEstado && svc.Status == ServiceControllerStatus.Stopped)
            {
                try
                {
                    svc.Start();
                    svc.WaitForStatus(ServiceControllerStatus.Running);
                }
                catch(Exception ex)
                {
                    throw ex;
                }
            }
            else if (!novoEstado && svc.Status == ServiceControllerStatus.Running)
            {
                try
                {
                    svc.Stop();
                    svc.WaitForStatus(ServiceControllerStatus.Stopped);
                }
                catch (Exception ex)
                {
                    throw ex;
                }
            }
        }
       
        /// <summary>
        /// Unregisters and then registers the DLL, both silently (/s), so any older registration is
        /// replaced. The path is quoted so spaces are allowed.
        /// </summary>
        public static void RegistrarDLL(FileInfo arquivo)
        {
            ExecutarCommandNoCmdComoAdministrator(@"regsvr32 /U """ + TratarArgumento(arquivo.FullName) + @""" /s");
            ExecutarCommandNoCmdComoAdministrator(@"regsvr32 """ + TratarArgumento(arquivo.FullName) + @""" /s");
        }

        /// <summary>
        /// Deletes the rule of the same name before adding it, so repeated calls do not build up
        /// duplicates. Example: port 8080 gives the inbound rule "Porta Entrada 8080" and the
        /// outbound rule "Porta Saida 8080", both for TCP.
        /// </summary>
        public static void LiberarPortaNoFireWall(int porta)
        {
            ExecutarCommandNoCmdComoAdministrator($"netsh advfirewall firewall delete rule name=\"Porta Entrada {porta}\"");
            ExecutarCommandNoCmdComoAdministrator($"netsh advfirewall firewall add rule name= \"Porta Entrada {porta}\" dir=in service=any action=allow protocol=TCP localport={porta}");

            ExecutarCommandNoCmdComoAdministrator($"netsh advfirewall firewall delete rule name=\"Porta Saida {porta}\"");
            ExecutarCommandNoCmdComoAdministrator($"netsh advfirewall firewall add rule name= \"Porta Saida {porta}\" dir=out service=any action=allow protocol=TCP localport={porta}");
        }
    }
}
