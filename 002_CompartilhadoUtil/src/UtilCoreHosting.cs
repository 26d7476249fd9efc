/*
 * Ensures a hosting bundle whose registry version contains "6.0" is present. If it is not, the
 * installer is downloaded from the URL given at construction and run, and the code waits for it.
 * It then checks again, throws RetornoErro if the check still fails, and removes the temp path.
 */
using Compartilhado.Servicos;
using System;
using System.Diagnostics;
using System.Linq;
using UtilTratarErros.Dominio.Entidades;

namespace Compartilhado.Util
{
    public class UtilCoreHosting
    {
        private const string _nomeDoInstaladorCore = "CoreHosting6";
        private const string _caminhoDestino = "c:\\RALTERO\\TempDownloadJR";
        private string _url;

        public UtilCoreHosting(string url)
        {
            _url = url;
        }

        public void VerificarCore()
        {
            if (ObterCoreNaoEstahInstalado()) InstalarCoreWindowsHosting();
        }

        private static bool ObterCoreNaoEstahInstalado()
        {
            // Contains matches a substring, so version 6.0.5 counts as installed. When no entry is
            // found, the empty string counts as missing.
            return !UtilRegedit.ObterVersaoProgramaInstaladoPeloRegedit("WINDOWS SERVER HOSTING").Contains("6.0");
        }

        private void InstalarCoreWindowsHosting()
        {
            UtilTratarArquivos.CriarPasta(_caminhoDestino);
            UtilTratarArquivos.BaixarArquivo(_url, @"c:\RALTERO\TempDownloadJR\CoreHosting6.exe");
            Process processo = Process.Start(@"c:\RALTERO\TempDownloadJR\CoreHosting6");
            processo.WaitForExit();
            if (ObterCoreNaoEstahInstalado()) throw new RetornoErro("Core não foi instalado corretamente", 0, false);
            UtilTratarArquivos.ExcluirArquivo(_caminhoDestino);
        }
    }
}
