/*
 * Adapts the ECF base for the NFCE product: it passes a fixed name up, its download fetches three
 * packages instead of one, and its extraction adds the XSD folder. The NFCE updater executable is
 * downloaded into the shared staging folder and run from there, so the same cleanup as the ECF
 * files removes it.
 */
using Compartilhado.Servicos;
using static Compartilhado.Servicos.MetodosPublicos;
using JRUtilitariosDeInstalacao.Dominio.Constantes;

namespace JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Dominio.Entidades
{
    public abstract class BaseUtilitarioJRPDVNFCE : BaseUtilitarioJRPDVECF
    {
        public BaseUtilitarioJRPDVNFCE() : base("VALLAREN PDV NFCE") { }

        protected override void BaixarArquivosTemporarios()
        {
            // The three downloads share the 0–50 progress band as 0 to 20, 20 to 40 and 40 to 50;
            // each trailing argument matches the end value of the download before it.
            BaixarArquivos(
            urlDeDownload: ConstantesJRUtilitario.ObterURLdoInstalador("AT VALLAREN PDV NFCE"),
            caminhoDestinoProDownload: "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\atnfce.exe",
            percentualConcluidoAoFinalizar: 20, 0);

            BaixarArquivos(
            urlDeDownload: ConstantesJRUtilitario.ObterURLdoInstalador("VALLAREN PDV REF"),
            caminhoDestinoProDownload: "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\JRPDVECF.zip",
            percentualConcluidoAoFinalizar: 40, 20);

            BaixarArquivos(
            urlDeDownload: ConstantesJRUtilitario.ObterURLdoInstalador("PASTA XSD"),
            caminhoDestinoProDownload: "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\xsd.zip",
            percentualConcluidoAoFinalizar: 50, 40);
        }

        protected void BaixarArquivosTemporariosAtualizadorNFCE()
        {
            BaixarArquivos(
            urlDeDownload: ConstantesJRUtilitario.ObterURLdoInstalador("AT VALLAREN PDV NFCE"),
            caminhoDestinoProDownload: "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\atnfce.exe",
            percentualConcluidoAoFinalizar: 50, 0);
        }

        protected void AtualizarParaNFCE()
        {
            ExecutarPrograma("C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\atnfce.exe");
        }

        protected override void ExtrairArquivosTemporarios()
        {
            // The XSD files go straight to C:\JRSystem\NFCe\ instead of to staging, and the base
            // then extracts the main archive.
            UtilTratarArquivos.ExtrairArquivoZip("C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\xsd.zip", "C:\\JRSystem\\NFCe\\");
            base.ExtrairArquivosTemporarios();
        }
    }
}
