/*
 * Fixed name and Windows paths for the GSNAPI package: install folder, downloaded zip, extraction
 * folders and version file. The same literal paths are also written out directly in
 * BaseUtilitarioGSNAPI and UtilitarioGSNAPIServico.
 */
namespace JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Dominio.Constantes
{
    public class ConstantesGSNAPIUtilitario
    {
        public const string Nome = "GSNAPI";
        public const string CaminhoGSNAPI = "C:\\RALTERO\\GSNAPI\\";
        public const string CaminhoDownloadGSNAPI = "C:\\RALTERO\\TempDownloadJR\\GSNAPI.ZIP";
        public const string CaminhoDescompactado = "C:\\RALTERO\\TempDownloadJR\\";
        public const string CaminhoDescompactadoFinal = "C:\\RALTERO\\TempDownloadJR\\GSNAPI";
        public const string CaminhoArquivoVersao = "C:\\RALTERO\\GSNAPI\\versao.txt";
    }
}
