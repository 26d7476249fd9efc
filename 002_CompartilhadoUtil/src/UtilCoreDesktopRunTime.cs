/*
 * Checks the registry's uninstall entries for one specific .NET Core host version. If it is
 * absent, the installer for the current OS bitness is downloaded into a temp folder and run, and
 * the code waits for it to finish. It then checks again, throws RetornoErro if the entry is still
 * missing, and deletes the temp path.
 */
using Compartilhado.Servicos;
using System;
using System.Diagnostics;
using UtilTratarErros.Dominio.Entidades;

namespace Compartilhado.Util
{
    public class UtilCoreDesktopRunTime
    {
        private const string _nomeDoInstaladorCore = "coreRunTime";
        private const string _caminhoDestino = "c:\\RALTERO\\TempDownloadJR";
        private string _instalador32bits;
        private string _instalador64bits;

        public UtilCoreDesktopRunTime(string instalador32,string instalador64)
        {
            _instalador32bits = instalador32;
            _instalador64bits = instalador64;
        }

        public void VerificarCore()
        {
            if (ObterCoreNaoEstahInstalado()) Instalar();
        }

        private static bool ObterCoreNaoEstahInstalado()
        {
            // An empty version string means no uninstall entry matched that name.
            return UtilRegedit.ObterVersaoProgramaInstaladoPeloRegedit("MICROSOFT .NET CORE HOST - 3.1.25").Equals("");
        }

        private void Instalar()
        {
            UtilTratarArquivos.CriarPasta(_caminhoDestino);
            UtilTratarArquivos.BaixarArquivo(UtilCMD.ObterSeWindowsEh64bits() ? _instalador64bits : _instalador32bits, @"c:\RALTERO\TempDownloadJR\coreRunTime.exe");
            Process processo = Process.Start(@"c:\RALTERO\TempDownloadJR\coreRunTime");
            processo.WaitForExit();
            if (ObterCoreNaoEstahInstalado()) throw new RetornoErro("Core não foi instalado corretamente",0,false);
            UtilTratarArquivos.ExcluirArquivo(_caminhoDestino);
        }
    }
}
