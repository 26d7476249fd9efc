/*
 * Shared step actions for the GSNAPI installer and uninstaller. Each protected method makes one
 * call into Util_IIS, UtilTratarArquivos or UtilCMD, using the fixed site name "GSNAPI", port 9595
 * and C:\RALTERO paths. Subclasses wrap these methods in Tasks inside their EtapaUtilitario lists.
 * The list order decides the order in which the steps run.
 */
using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;

namespace JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Dominio.Entidades
{
    public abstract class BaseUtilitarioGSNAPI : BaseUtilitario
    {
        public BaseUtilitarioGSNAPI() : base("GSNAPI") { }

        protected void VerificarIIS()
        {
            Util_IIS.VerificarIIS();
        }

        protected override void BaixarArquivosTemporarios()
        {
            // The URL comes from ConstantesJRUtilitario.ListaDeInstaladores, which
            // JRUtilitarioServico fills when it loads the program list.
            BaixarArquivos(ConstantesJRUtilitario.ObterURLdoInstalador("GSNAPI"), "C:\\RALTERO\\TempDownloadJR\\GSNAPI.ZIP", 60, 0);
        }

        protected void VerificarHostingCore()
        {
            var utilCoreHosting = new UtilCoreHosting(ConstantesJRUtilitario.ObterURLdoInstalador("CORE HOSTING"));
            utilCoreHosting.VerificarCore();
        }

        protected void ReiniciarIIS()
        {
            Util_IIS.ReiniciarServicoIIS();
        }

        protected void PararServicoGSNAPInoIIS()
        {
            Util_IIS.DefinirStatusDeSiteIIS("GSNAPI", false);
        }

        protected void RemoverGSNAPInoIIS()
        {
            Util_IIS.RemoverSiteNoIIS("GSNAPI");
        }

        protected void MoverArquivosInicial()
        {
            // Saves the ODBC connection file to the backup location so MoverArquivosFinal can copy
            // it back after the folder contents are replaced.
            UtilTratarArquivos.CopiarArquivo("C:\\RALTERO\\GSNAPI\\" + ConstantesJRUtilitario.ArquivoConexaoODBC,
                ConstantesJRUtilitario.ArquivoCaminhoDeBackup);
        }

        protected void ExtrairArquivos()
        {
            UtilTratarArquivos.ExtrairArquivoZip("C:\\RALTERO\\TempDownloadJR\\GSNAPI.ZIP", "C:\\RALTERO\\TempDownloadJR\\");
        }
        
        protected void MoverArquivosFinal()
        {
            // Wait blocks until the move finishes, so the connection file is copied back only
            // after the new files are in place.
            UtilTratarArquivos.MoverPasta("C:\\RALTERO\\TempDownloadJR\\GSNAPI", "C:\\RALTERO\\GSNAPI\\").Wait();
            UtilTratarArquivos.CopiarArquivo(ConstantesJRUtilitario.ArquivoCaminhoDeBackup + ConstantesJRUtilitario.ArquivoConexaoODBC,
                "C:\\RALTERO\\GSNAPI\\");
        }

        protected void ExcluirArquivosTemporarios()
        {
            // Deletes the backup folder, so it must run after MoverArquivosFinal has restored the
            // connection file from it.
            UtilTratarArquivos.ExcluirPasta(ConstantesJRUtilitario.ArquivoCaminhoDeBackup).Wait();
            UtilTratarArquivos.ExcluirArquivo("C:\\RALTERO\\TempDownloadJR\\GSNAPI");
        }

        internal void CriarRegraNoFirewall()
        {
            // Same port that AdicionarGSNAPIaoIIS binds the site to.
            UtilCMD.LiberarPortaNoFireWall(9595);
        }

        protected void ExcluirPastaGSNAPI()
        {
            UtilTratarArquivos.ExcluirPasta("C:\\RALTERO\\GSNAPI\\").Wait();
        }

        protected void IniciarServicoGSNAPInoIIS()
        {
            Util_IIS.DefinirStatusDeSiteIIS("GSNAPI", true);
        }

        protected void CriarPermissaoNaNovaPasta()
        {
            // Grants the IIS user rights on the install folder that the site created by
            // AdicionarGSNAPIaoIIS points at.
            UtilTratarArquivos.CriarPermissaoNaPasta(Util_IIS.UsuarioIIS, "C:\\RALTERO\\GSNAPI\\");
        }

        protected void CriandoArquivoCripto()
        {
            // Relative path, so the source file is looked up in the current working directory.
            UtilTratarArquivos.CopiarArquivo(".\\ConexaoODBC.txt", "C:\\RALTERO\\GSNAPI\\");
        }

        protected void AdicionarGSNAPIaoIIS()
        {
            Util_IIS.AdicionarSiteNoIIS("GSNAPI", 9595, "C:\\RALTERO\\GSNAPI\\");
        }

        protected void AtivandoGSNAPInoIIS()
        {
            // Makes the same call as IniciarServicoGSNAPInoIIS.
            Util_IIS.DefinirStatusDeSiteIIS("GSNAPI", true);
        }

        protected void PararServicoJrSincronizador()
        {
            // Controls the Windows service named "JrSincronizador".
            UtilCMD.DefinirStatusDoServico("JrSincronizador", false);
        }
        
        protected void IniciarServicoJrSincronizador()
        {
            UtilCMD.DefinirStatusDoServico("JrSincronizador", true);
        }
    }
}
