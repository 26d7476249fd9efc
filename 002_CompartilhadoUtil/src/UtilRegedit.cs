/*
 * Reads the Windows registry for installed programs, ODBC drivers and the user's ODBC data
 * sources. The program lookup scans the native and the WOW6432Node Uninstall keys under both local
 * machine and current user, upper-cases each DisplayName and matches by substring. The version
 * helpers reduce the result to the first match's DisplayVersion, or an empty string. The ODBC
 * lookups open nested subkeys one level at a time and return an empty list when a level is
 * missing.
 */
using Compartilhado.Dominio.Entidades;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Compartilhado.Util
{
    public class UtilRegedit
    {
        /// <summary>
        /// Both paths are searched under each hive, covering native entries and 32-bit entries
        /// placed under WOW6432Node.
        /// </summary>
        private static List<string> _keys = new List<string>
        {
            "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Uninstall",
            "SOFTWARE\\WOW6432Node\\Microsoft\\Windows\\CurrentVersion\\Uninstall"
        };

        public static bool ObterSeProgramaEstahInstalado(string nome)
        {
            return !ObterVersaoProgramaInstaladoPeloRegedit(nome).Equals("");
        }

        public static string ObterVersaoProgramaInstaladoPeloRegedit(string nome)
        {
            List<ProgramaInstalado> programaInstaladoEncontrado = ObterProgramaInstalado(nome);
            // The matches are sorted by name, so the first one is the lowest alphabetically. An
            // empty string means no match, which ObterSeProgramaEstahInstalado and the installer
            // checks rely on.
            return programaInstaladoEncontrado.Count.Equals(0) ? "" : programaInstaladoEncontrado[0].VersaoInstalada;
        }

        public static List<ProgramaInstalado> ObterProgramaInstalado(string nome)
        {
            List<ProgramaInstalado> programas = new List<ProgramaInstalado>();
            // Opens the 64-bit view explicitly, so a 32-bit process still reads the native
            // Uninstall key and is not redirected.
            EncontrarInstaladoresRegistrados(RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64), _keys, programas);
            EncontrarInstaladoresRegistrados(RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry64), _keys, programas);
            // The search text is upper-cased to match the upper-cased names, which makes the test
            // ignore case. Example: "server hosting" matches "WINDOWS SERVER HOSTING".
            return programas.Where(s => s.Nome.Contains(nome.ToUpper())).Distinct().OrderBy(i => i.Nome).ToList();
        }

        public static List<string> ObterListaDeDriversODBC()
        {
            List<string> entradas = new List<string>();

            // Registry.LocalMachine uses the running process's view, so a 32-bit process lists the
            // 32-bit drivers.
            RegistryKey key = Registry.LocalMachine.OpenSubKey("Software");
            if (key != null)
            {
                key = key.OpenSubKey("ODBC");
                if (key != null) key = key.OpenSubKey("ODBCINST.INI");
                if (key != null) key = key.OpenSubKey("ODBC Drivers");
                if (key != null)
                {
                    foreach (string s in key.GetValueNames())
                        entradas.Add(s);
                }
                try { key.Close(); } catch { }
            }
            return entradas;

        }

        /// <summary>
        /// Keeps each data source whose name contains any of the given fragments, ignoring case.
        /// From each it reads the DATABASE, PORT, UID, PWD and SERVER values; missing values become
        /// empty strings.
        /// </summary>
        public static List<Compartilhado.Dominio.Entidades.ConexaoODBCDSN> ObterListaDeConexoesODBC(string[] listaDeConexoes)
        {
            List<Compartilhado.Dominio.Entidades.ConexaoODBCDSN> conexoes = new List<ConexaoODBCDSN>();

            RegistryKey key = Registry.CurrentUser.OpenSubKey("Software");
            if (key != null)
            {
                key = key.OpenSubKey("ODBC");
                if (key != null) key = key.OpenSubKey("ODBC.INI");
                if (key != null)
                {
                    foreach (var nome in key.GetSubKeyNames())
                    {
                        if(listaDeConexoes.Where(x=>nome.ToUpper().Contains(x.ToUpper())).Any())
                        {
                            RegistryKey conexaoEncontrada = key.OpenSubKey(nome);
                            conexoes.Add(new ConexaoODBCDSN(nome,Convert.ToString(conexaoEncontrada.GetValue("DATABASE")), Convert.ToString(conexaoEncontrada.GetValue("PORT")),Convert.ToString(conexaoEncontrada.GetValue("UID")), Convert.ToString(conexaoEncontrada.GetValue("PWD")), Convert.ToString(conexaoEncontrada.GetValue("SERVER"))));
                        }
                    }
                }
                try { key.Close(); } catch { }
            }
            return conexoes;
        }

        /// <summary>
        /// Adds one entry for each Uninstall subkey with a non-empty DisplayName. A missing base
        /// key is skipped, and the empty catch skips any subkey that cannot be opened or read.
        /// </summary>
        private static void EncontrarInstaladoresRegistrados(RegistryKey regKey, List<string> keys, List<ProgramaInstalado> installed)
        {
            foreach (string key in keys)
            {
                using (RegistryKey rk = regKey.OpenSubKey(key))
                {
                    if (rk == null) continue;
                    foreach (string skName in rk.GetSubKeyNames())
                    {
                        using (RegistryKey sk = rk.OpenSubKey(skName))
                        {
                            try
                            {
                                ProgramaInstalado programaEncontrado = new ProgramaInstalado(Convert.ToString(sk.GetValue("DisplayName")).ToUpper(), Convert.ToString(sk.GetValue("DisplayVersion")));
                                if (!string.IsNullOrEmpty(programaEncontrado.Nome)) installed.Add(programaEncontrado);
                            }
                            catch
                            {
                            }
                        }
                    }
                }
            }
        }
    }
}
