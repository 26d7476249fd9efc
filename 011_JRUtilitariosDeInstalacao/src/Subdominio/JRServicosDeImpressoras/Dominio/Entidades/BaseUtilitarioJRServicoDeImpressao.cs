/*
 * Shared steps for the printer service utility. A zip is downloaded and extracted into
 * C:\RALTERO\TempDownloadJR\, moved into C:\RALTERO\JRServicoImpressao\, registered and started as
 * the Windows service JRServicoImpressao, and port 8080 is opened in the firewall. The
 * ImpressorasRede.txt printer list is copied to staging before an update and put back afterwards,
 * so its configuration survives the folder move. The methods named Antigo work on a service called
 * Service1 and on a separate folder.
 */
using JRUtilitariosDeInstalacao.Subdominio.JRServicosDeImpressoras.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using Compartilhado.Servicos;
using Compartilhado.Util;
using static Compartilhado.Servicos.MetodosPublicos;
using JRUtilitariosDeInstalacao.Dominio.Constantes;

namespace JRUtilitariosDeInstalacao.Subdominio.JRServicosDeImpressoras.Dominio.Entidades
{
    public abstract class BaseUtilitarioJRServicoDeImpressao : BaseUtilitario
    {
        protected BaseUtilitarioJRServicoDeImpressao() : base("VALLAREN Servico De Impressão")
        {
        }

        protected override void BaixarArquivosTemporarios()
        {
            BaixarArquivos(
            urlDeDownload: ConstantesJRUtilitario.ObterURLdoInstalador("VALLAREN SERVICO IMPRESSAO"),
            caminhoDestinoProDownload: "C:\\RALTERO\\TempDownloadJR\\JRServicoImpressao.zip",
            percentualConcluidoAoFinalizar: 50, 0);
        }

        protected void ExtrairArquivosTemporarios()
        {
            UtilTratarArquivos.ExtrairArquivoZip("C:\\RALTERO\\TempDownloadJR\\JRServicoImpressao.zip", "C:\\RALTERO\\TempDownloadJR\\");
        }

        protected void MoverArquivosParaAPastaFinal()
        {
            // Here the printer list goes into Impressoras before the folder move; the update path
            // below does the reverse order and copies instead of moving.
            UtilTratarArquivos.MoverArquivo("C:\\RALTERO\\TempDownloadJR\\ImpressorasRede.txt", "C:\\RALTERO\\JRServicoImpressao\\Impressoras\\");
            UtilTratarArquivos.MoverPasta("C:\\RALTERO\\TempDownloadJR\\JRServicoImpressao\\", "C:\\RALTERO\\JRServicoImpressao\\").Wait();
        }

        protected void MoverArquivoAtualizacao()
        {
            // The saved list is copied back into Impressoras only after the package folder has
            // been moved into place.
            UtilTratarArquivos.MoverPasta("C:\\RALTERO\\TempDownloadJR\\JRServicoImpressao\\", "C:\\RALTERO\\JRServicoImpressao\\").Wait();
            UtilTratarArquivos.CopiarArquivo("C:\\RALTERO\\TempDownloadJR\\ImpressorasRede.txt", "C:\\RALTERO\\JRServicoImpressao\\Impressoras\\");
        }

        protected void MoverArquivoBackupConfiguracaoImpressora()
        {
            // Has to run before MoverArquivoAtualizacao, because it saves the current list to
            // staging for that method to restore.
            UtilTratarArquivos.CopiarArquivo("C:\\RALTERO\\JRServicoImpressao\\Impressoras\\ImpressorasRede.txt",
             "C:\\RALTERO\\TempDownloadJR\\");
        }

        internal void CriarRegraNoFirewall()
        {
            UtilCMD.LiberarPortaNoFireWall(8080);
        }

        protected void MoverArquivoBackupConfiguracaoImpressoraAntigo()
        {
            // Reads the list from the folder under C:\ServicoImpressorasJrRestaurante into the
            // same staging location.
            UtilTratarArquivos.CopiarArquivo("C:\\ServicoImpressorasJrRestaurante\\Impressoras\\Impressoras\\ImpressorasRede.txt",
             "C:\\RALTERO\\TempDownloadJR\\");
        }

        protected void RegistrarServico()
        {
            UtilPowerShell.AdicionarServicoNoWindows("JRServicoImpressao", "C:\\RALTERO\\JRServicoImpressao\\JrServicoImpressao.exe");
        }

        protected void IniciarServico()
        {
            UtilCMD.DefinirStatusDoServico("JRServicoImpressao", true);
        }

        protected void ExcluirArquivosTemporarios()
        {
            // Deletes the whole TempDownloadJR folder after the zip, so anything else staged
            // there, such as the PDV ECF staging subfolder, goes too.
            UtilTratarArquivos.ExcluirArquivo("C:\\RALTERO\\TempDownloadJR\\JRServicoImpressao.zip");
            UtilTratarArquivos.ExcluirPasta("C:\\RALTERO\\TempDownloadJR\\").Wait();
        }

        protected void CriarArquivoCripto()
        {
            // Paths starting with .\ resolve against the process working directory, so this method
            // and CriarConexaoGSNWS read the same ConexaoODBC.txt.
            UtilTratarArquivos.CopiarArquivo(".\\ConexaoODBC.txt", "C:\\RALTERO\\JRServicoImpressao\\");
        }

        protected void CriarConexaoGSNWS()
        {
            UtilPowerShell.AdicionarConexaoODBC("gsnws", ".\\ConexaoODBC.txt", false);
        }

        protected void ExcluirArquivosInstalados()
        {
            UtilTratarArquivos.ExcluirPasta("C:\\RALTERO\\JRServicoImpressao\\").Wait();
        }

        protected void PararServico()
        {
            // Passing false is the stop counterpart of the true passed in IniciarServico.
            UtilCMD.DefinirStatusDoServico("JRServicoImpressao", false);
        }

        protected void PararServicoAntigo()
        {
            UtilCMD.DefinirStatusDoServico("Service1", false);
        }

        protected void RemoverServico()
        {
            UtilCMD.RemoverServicoWindows("JRServicoImpressao");
        }

        protected void RemoverServicoAntigo()
        {
            UtilCMD.RemoverServicoWindows("Service1");
        }
    }
}
