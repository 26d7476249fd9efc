/*
 * Abstract base for the sincronizador install, update and uninstall services. Each public method
 * is one step, and the subclasses wrap these steps in Tasks. The steps share the fixed paths in
 * ConstantesJRSincronizadorUtilitario, so they depend on running in order. First the archive is
 * downloaded and extracted to the temporary folder, then the extracted subfolder is moved into the
 * install folder. During an update, Config.ini is backed up before the move and copied back
 * afterwards.
 */
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Dominio.Constantes;
using System.Net.Http;
using static Compartilhado.Servicos.UtilTratarArquivos;
using static Compartilhado.Util.UtilCMD;

namespace JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Dominio.Entidades
{
    public abstract class BaseUtilitarioJRSincronizador : BaseUtilitario
    {
        protected BaseUtilitarioJRSincronizador() : base(ConstantesJRSincronizadorUtilitario.Nome)
        {

        }
        protected override void BaixarArquivosTemporarios()
        {
            // Resolves the installer address by key rather than using the DownloadUrl constant,
            // and saves the file where ExtrairArquivos expects it.
            BaixarArquivos(ConstantesJRUtilitario.ObterURLdoInstalador("VALLAREN SINCRONIZADOR"), ConstantesJRSincronizadorUtilitario.CaminhoDownload, 60, 0);
        }

        /// <summary>
        /// Both architecture URLs are passed; the selection between them happens inside
        /// UtilCoreDesktopRunTime.
        /// </summary>
        public void VerificarCore()
        {
            string url86 = ConstantesJRUtilitario.ObterURLdoInstalador("CORE DESKTOP 86X");
            string url64 = ConstantesJRUtilitario.ObterURLdoInstalador("CORE DESKTOP 64X");
            UtilCoreDesktopRunTime core = new UtilCoreDesktopRunTime(url86, url64);
            core.VerificarCore();
            
        }

        /// <summary>
        /// The service is registered as "JRSincronizador" but stopped and removed as
        /// "JrSincronizador". Windows service names are not case-sensitive, so these refer to the
        /// same service.
        /// </summary>
        public void PararServico()
        {
            DefinirStatusDoServico("JrSincronizador", false);
        }

        public void IniciarServico()
        {
            DefinirStatusDoServico("JrSincronizador", true);
        }

        public void MoverArquivosParaAPastaDoRALTERO()
        {
            // Wait ensures the install folder is filled before the locally saved Config.ini is
            // moved into it.
            MoverPasta(ConstantesJRSincronizadorUtilitario.DestinoTemporarioDescompactadoFinal, ConstantesJRSincronizadorUtilitario.CaminhoJRSincronizador).Wait();
            MoverArquivo(ConstantesJRSincronizadorUtilitario.CaminhoLocalDoArquivoDeConfiguracao, ConstantesJRSincronizadorUtilitario.CaminhoJRSincronizador);
        }

        public void ExcluindoArquivosTemporarios()
        {
            ExcluirArquivo(ConstantesJRSincronizadorUtilitario.DestinoTemporarioDescompactadoFinal);
        }

        public void AdicionarServico()
        {
            UtilPowerShell.AdicionarServicoNoWindows("JRSincronizador", @"C:\RALTERO\JrSincronizador\JrSincronizador.exe");
        }

        public void RemoverServido()
        {
            RemoverServicoWindows("JrSincronizador");
        }
        /// <summary>
        /// Backs up the current configuration so that the files moved in by MoverArquivosFinal do
        /// not lose it.
        /// </summary>
        public void MoverArquivosInicial()
        {
            CopiarArquivo(ConstantesJRSincronizadorUtilitario.CaminhoJRSincronizador + "Config.ini", ConstantesJRSincronizadorUtilitario.PastaDeBackup);
        }

        public void ExtrairArquivos()
        {
            ExtrairArquivoZip(ConstantesJRSincronizadorUtilitario.CaminhoDownload, ConstantesJRSincronizadorUtilitario.DestinoTemporarioDescompactado);
        }
        public void MoverArquivosFinal()
        {
            MoverPasta(ConstantesJRSincronizadorUtilitario.DestinoTemporarioDescompactadoFinal, ConstantesJRSincronizadorUtilitario.CaminhoJRSincronizador).Wait();
            // Copying the backup after the move means the saved configuration replaces any
            // Config.ini that came with the package.
            CopiarArquivo(ConstantesJRSincronizadorUtilitario.PastaDeBackup + "Config.ini", ConstantesJRSincronizadorUtilitario.CaminhoJRSincronizador);
        }

        /// <summary>
        /// Besides the extracted subfolder and the downloaded zip, this also removes the runtime
        /// installer that may have been left in the temporary folder.
        /// </summary>
        public void ExcluirArquivosTemporarios()
        {
            ExcluirPasta(ConstantesJRSincronizadorUtilitario.DestinoTemporarioDescompactadoFinal).Wait();
            ExcluirArquivo(ConstantesJRSincronizadorUtilitario.CaminhoDownload);
            ExcluirArquivo(@"C:\RALTERO\TempDownloadJR\coreRunTime.exe");
        }

        /// <summary>
        /// Gives the IIS user rights on the install folder, so it must run after the files have
        /// been moved there.
        /// </summary>
        public void CriarPermissaoNaNovaPasta()
        {            
            CriarPermissaoNaPasta(Util_IIS.UsuarioIIS, ConstantesJRSincronizadorUtilitario.CaminhoJRSincronizador);
        }

        /// <summary>
        /// Deletes the whole install folder, including Config.ini and versao.txt.
        /// </summary>
        public void ExluirPasta()
        {
            ExcluirPasta(@"C:\RALTERO\JrSincronizador").Wait();
        }
    }
}
