/*
 * Sets the panel's paths: the download lands in a subfolder of the shared temp folder, is
 * extracted beside it, then moved to the install folder, where the executable's version is read.
 */
namespace JRUtilitariosDeInstalacao.Subdominio.JRPainel.Dominio
{
    public class ConstantesUtilitarioJRPainel
    {
        public ConstantesUtilitarioJRPainel()
        {
        }

        public static string Nome = "VALLAREN Painel";
        public static string UrlDownload = "http://www.downloads.example/JRPainel.exe";
        public static string PastaTemporaria = "C:\\RALTERO\\TempDownloadJR\\";
        /// <summary>
        /// Both combined paths are built from PastaTemporaria once, at type initialization, so
        /// changing PastaTemporaria later does not update them.
        /// </summary>
        public static string ArquivoDownload = PastaTemporaria + "JRPainelTemp\\JRPainel.exe";
        public static string PastaTemporariaDownload = PastaTemporaria + "JRPainelTemp\\JRPainel\\";
        public static string PastaDestino = "C:\\JRPDV\\JRPainel\\";
        public static string CaminhoDoExecutavelDoJRPainel = "C:\\JRPDV\\JRPainel\\JRGerenciadorDeProgramas.exe";
    }
}
