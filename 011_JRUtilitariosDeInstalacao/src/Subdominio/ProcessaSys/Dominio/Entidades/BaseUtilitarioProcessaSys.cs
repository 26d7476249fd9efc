/*
 * Shared building blocks that derived ProcessaSys utilities combine into install, update and
 * uninstall steps: IIS site control, downloading and unzipping the package, moving files between
 * the temporary, old and new install folders, a firewall rule and folder permissions. All paths
 * come from ConstantesUtilitarioProcessaSys, so every method works on the same fixed folders. The
 * connection file dbconnection.txt is carried across a replacement: it is parked in the backup
 * folder, or read from the old folder, before the new files arrive, and copied into the new folder
 * afterwards. Asynchronous folder helpers are waited on, so each file operation finishes before
 * the next one starts.
 */
using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Dominio.Constantes;

namespace JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Dominio.Entidades
{
    public abstract class BaseUtilitarioProcessaSys : BaseUtilitario
    {

        protected BaseUtilitarioProcessaSys() : base(ConstantesUtilitarioProcessaSys.Nome)
        {

        }

        protected void VerificarIIS()
        {
            Util_IIS.VerificarIIS();
        }

        protected override void BaixarArquivosTemporarios()
        {
            BaixarArquivos(ConstantesJRUtilitario.ObterURLdoInstalador("PROCESSASYS"), ConstantesUtilitarioProcessaSys.DownloadCaminho, 60, 0);
        }

        protected void ReiniciarIIS()
        {
            Util_IIS.ReiniciarServicoIIS();
        }

        protected void PararServicoProcessaSysnoIIS()
        {
            Util_IIS.DefinirStatusDeSiteIIS(ConstantesUtilitarioProcessaSys.NomeSite, false);
        }

        protected void RemoverProcessaSysnoIIS()
        {
            Util_IIS.RemoverSiteNoIIS(ConstantesUtilitarioProcessaSys.NomeSite);
        }

        /// <summary>
        /// Must run before the new files replace the install folder; it parks dbconnection.txt in
        /// PastaDeBackup so MoverArquivosFinal can restore it.
        /// </summary>
        protected void MoverArquivosInicial()
        {
            UtilTratarArquivos.MoverArquivo(ConstantesUtilitarioProcessaSys.CaminhoNovoProcessaSisWeb + ConstantesUtilitarioProcessaSys.dbconection, ConstantesUtilitarioProcessaSys.PastaDeBackup);
        }

        protected void ExtrairArquivos()
        {
            UtilTratarArquivos.ExtrairArquivoZip(ConstantesUtilitarioProcessaSys.DownloadCaminho, ConstantesUtilitarioProcessaSys.CaminhoDescompatado);
        }

        protected void MoverArquivosFinal()
        {

            // The source is the ProcessaSisWeb folder inside the unzipped tree, so ExtrairArquivos
            // must already have run. Waiting here makes sure the folder is in place before the
            // connection file is copied into it.
            UtilTratarArquivos.MoverPasta(ConstantesUtilitarioProcessaSys.CaminhoDescompatado + "\\ProcessaSisWeb\\", ConstantesUtilitarioProcessaSys.CaminhoNovoProcessaSisWeb).Wait();

            UtilTratarArquivos.CopiarArquivo(ConstantesUtilitarioProcessaSys.PastaDeBackup + ConstantesUtilitarioProcessaSys.dbconection, ConstantesUtilitarioProcessaSys.CaminhoNovoProcessaSisWeb);
        }

        internal void CriarRegraNoFirewall()
        {
            // This port must match the 8080 binding that AdicionarProcessaSYSaoIIS gives the site.
            UtilCMD.LiberarPortaNoFireWall(8080);
        }

        protected void MoverArquivosInstalacao()
        {
            UtilTratarArquivos.MoverPasta(ConstantesUtilitarioProcessaSys.CaminhoDescompatado + "\\ProcessaSisWeb\\", ConstantesUtilitarioProcessaSys.CaminhoNovoProcessaSisWeb).Wait();

            // No backup is restored here. A connection file is generated in TempDownloadJR and
            // then copied into the new site folder.
            UtilCriptografia.CriarArquivoDBConnection("C:\\RALTERO\\TempDownloadJR\\");

            UtilTratarArquivos.CopiarArquivo("C:\\RALTERO\\TempDownloadJR\\" + ConstantesUtilitarioProcessaSys.dbconection, ConstantesUtilitarioProcessaSys.CaminhoNovoProcessaSisWeb);
        }

        protected void ExcluirArquivosTemporarios()
        {
            UtilTratarArquivos.ExcluirPasta(ConstantesUtilitarioProcessaSys.CaminhoDescompatado).Wait();

            UtilTratarArquivos.ExcluirArquivo(ConstantesUtilitarioProcessaSys.DownloadCaminho);
        }

        protected void IniciarServicoProcessaSysnoIIS()
        {
            Util_IIS.DefinirStatusDeSiteIIS(ConstantesUtilitarioProcessaSys.NomeSite, true);
        }

        protected void CriarPermissaoNaNovaPasta()
        {

            UtilTratarArquivos.CriarPermissaoNaPasta(Util_IIS.UsuarioIIS, ConstantesUtilitarioProcessaSys.CaminhoNovoProcessaSisWeb);
        }

        protected void AdicionarProcessaSYSaoIIS()
        {
            Util_IIS.AdicionarSiteNoIIS(ConstantesUtilitarioProcessaSys.NomeSite, 8080, ConstantesUtilitarioProcessaSys.CaminhoNovoProcessaSisWeb);
        }

        protected void ExcluirPastaProcessaSysnoIIS()
        {
            // Removes both the old c:\PROCESSASISWEB folder and the current install folder, unlike
            // ExcluirPastaAntigaProcessaSysnoIIS, which removes only the old one.
            UtilTratarArquivos.ExcluirPasta(ConstantesUtilitarioProcessaSys.CaminhoAntigoProcessaSisWeb).Wait();

            UtilTratarArquivos.ExcluirPasta(ConstantesUtilitarioProcessaSys.CaminhoNovoProcessaSisWeb).Wait();
        }

        protected void ExcluirPastaAntigaProcessaSysnoIIS()
        {
            UtilTratarArquivos.ExcluirPasta(ConstantesUtilitarioProcessaSys.CaminhoAntigoProcessaSisWeb).Wait();
        }

        protected void MoverArquivosAtualizacaoAntigoParaNovo()
        {
            UtilTratarArquivos.MoverPasta(ConstantesUtilitarioProcessaSys.CaminhoDescompatado + "\\PROCESSASISWEB\\", ConstantesUtilitarioProcessaSys.CaminhoNovoProcessaSisWeb).Wait();

            // Reads dbconnection.txt from the old install folder, so this must run before
            // ExcluirPastaAntigaProcessaSysnoIIS deletes that folder.
            UtilTratarArquivos.CopiarArquivo(ConstantesUtilitarioProcessaSys.CaminhoAntigoProcessaSisWeb + ConstantesUtilitarioProcessaSys.dbconection, ConstantesUtilitarioProcessaSys.CaminhoNovoProcessaSisWeb);
        }

    }
}
