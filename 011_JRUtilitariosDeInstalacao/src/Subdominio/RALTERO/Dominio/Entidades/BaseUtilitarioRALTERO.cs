using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Dominio.Constantes;
using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace JRUtilitariosDeInstalacao.Subdominio.RALTERO.Dominio.Entidades
{
    /// <summary>
    /// Steps of the VALLAREN Gerente (RALTERO): its package atjr.zip is extracted to a temporary
    /// folder and moved over C:\RALTERO\; the dlls it uses are registered from C:\RALTERO\DLLs\.
    /// </summary>
    public abstract class BaseUtilitarioRALTERO : BaseUtilitario
    {
        /// <summary>
        /// Programs the install checks, and installs when missing, before its own steps.
        /// </summary>
        protected List<BaseUtilitario> utilitarios = new List<BaseUtilitario>();

        protected BaseUtilitarioRALTERO() : base(ConstantesUtilitarioRALTERO.Nome)
        {
        }

        protected override void BaixarArquivosTemporarios()
        {
            BaixarArquivos(ConstantesJRUtilitario.ObterURLdoInstalador("RALTERO"), ConstantesUtilitarioRALTERO.CaminhoDownload, 50, 0);
        }

        protected void BaixarDLLs()
        {
            BaixarArquivos(ConstantesJRUtilitario.ObterURLdoInstalador("RALTERO DLLS"), ConstantesUtilitarioRALTERO.CaminhoDownloadDLLs, 10, 0);
            BaixarArquivos(ConstantesJRUtilitario.ObterURLdoInstalador("RALTERO"), ConstantesUtilitarioRALTERO.CaminhoDownload, 15, 10);
        }

        protected void ExtrairDlls()
        {
            UtilTratarArquivos.ExtrairArquivoZip(ConstantesUtilitarioRALTERO.CaminhoDownloadDLLs, ConstantesUtilitarioRALTERO.CaminhoDLLs);
        }

        /// <summary>
        /// Each dll is copied to the 32-bit system folder and registered by its full path.
        /// </summary>
        protected void RegistrarDlls()
        {
            string pastaDoSistema = Environment.GetFolderPath(Environment.SpecialFolder.SystemX86) + "\\";
            foreach (var dll in UtilTratarArquivos.ObterArquivosDeUmaPasta(ConstantesUtilitarioRALTERO.CaminhoDLLs))
            {
                UtilTratarArquivos.CopiarArquivo(dll.FullName, pastaDoSistema);
                UtilCMD.RegistrarDLL(dll);
            }
        }

        protected void ResitrarDLLsAtualizacao()
        {
            RegistrarDlls();
        }

        protected void CriarODBCGSN()
        {
            UtilPowerShell.AdicionarConexaoODBC("raltero", ConstantesUtilitarioRALTERO.CaminhoArquivoODBCGSN, true);
        }

        protected void ExtrairArquivoATJR()
        {
            UtilTratarArquivos.ExtrairArquivoZip(ConstantesUtilitarioRALTERO.CaminhoDownload, ConstantesUtilitarioRALTERO.CaminhoDescompactado);
        }

        protected void MoverArquivosRALTERO()
        {
            UtilTratarArquivos.MoverPasta(ConstantesUtilitarioRALTERO.CaminhoDescompactado, ConstantesUtilitarioRALTERO.CaminhoDaPasta).Wait();
        }

        /// <summary>
        /// Removes the folder the package was extracted to, left from an earlier run or emptied by
        /// the move; the downloaded package stays until the next download replaces it.
        /// </summary>
        protected void ExcluirArquivosAntigos()
        {
            UtilTratarArquivos.ExcluirPasta(ConstantesUtilitarioRALTERO.CaminhoDescompactado).Wait();
        }

        /// <summary>
        /// The Gerente holds its files open while it runs, so it is closed before they are replaced.
        /// </summary>
        protected void EncerrarProcessosDoRALTERO()
        {
            foreach (var processo in Process.GetProcessesByName(ConstantesUtilitarioRALTERO.NomeDoProcesso))
            {
                processo.Kill();
                processo.WaitForExit();
            }
        }

        protected void ExecutarReload()
        {
            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(ConstantesUtilitarioRALTERO.CaminhoReload))
                UtilCMD.ExecutarCommandNoCmdComoAdministrator(new List<string> { "cd " + ConstantesUtilitarioRALTERO.CaminhoDaPasta, ConstantesUtilitarioRALTERO.CaminhoReload });
        }

        protected void ExecutarRALTERO()
        {
            UtilTratarArquivos.ExecutarPrograma(ConstantesUtilitarioRALTERO.CaminhoExecutavel, "", false);
        }

        protected void CriarBancoRALTERO()
        {
            if (!UtilTratarArquivos.ObterSeArquivoOUPastaExiste(ConstantesUtilitarioRALTERO.CaminhoBancoRALTERO))
                UtilMySQL.ExecutarDumpBanco(ConstantesUtilitarioRALTERO.CaminhoDumpRALTERO);
        }

        protected void CriarPastasNFE()
        {
            UtilTratarArquivos.CriarPasta(ConstantesUtilitarioRALTERO.CaminhoPastaNFE);
        }

        protected void CriarAtalhoRALTERO()
        {
            MetodosPublicos.AdicionarAtalhoNoWindows("VALLAREN Gerente", ConstantesUtilitarioRALTERO.CaminhoExecutavel, ConstantesUtilitarioRALTERO.CaminhoIcone);
        }

        protected void AdicionarPermissao()
        {
            UtilTratarArquivos.CriarPermissaoNaPasta(Util_IIS.UsuarioIIS, ConstantesUtilitarioRALTERO.CaminhoDaPasta);
        }
    }
}
