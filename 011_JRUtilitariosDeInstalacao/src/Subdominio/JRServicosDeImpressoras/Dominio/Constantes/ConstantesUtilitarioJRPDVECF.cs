/*
 * Collects the PDV ECF product name, shortcut names, download sources and Windows paths as
 * compile-time string constants; the paths match the literals used by the PDV ECF base class.
 */
namespace JRUtilitariosDeInstalacao.Subdominio.JRServicosDeImpressoras.Dominio.Constantes
{
    public class ConstantesUtilitarioJRPDVECF
    {
        public const string Nome = "VALLAREN PDV ECF";
        public const string NomeAtalho = "VALLAREN FRENTE CAIXA";
        public const string CaminhoArquivoVersao = "C:\\JRSystem\\BIN\\JRPDV\\bin\\versao.txt";
        public const string DownloadUrl = "http://www.pdvdownloads.example/JRPDVREF.zip";
        public const string DownloadDestino = "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\JRPDVECF.zip";
        /// <summary>
        /// Staging folder; the downloaded archive, the updater and the ODBC text files all sit
        /// under it.
        /// </summary>
        public const string CaminhoDescompactado = "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\";
        public const string CaminhoInstalacao = "C:\\JRSystem\\";
        public const string CaminhoInstalacaoDoBanco = "C:\\Mysql\\data\\ecf\\";
        public const string CaminhoExecutavel = "C:\\JRSystem\\BIN\\JRPDV\\bin\\JRPDV.exe";
        public const string CaminhoIcone = "C:\\JRSystem\\BIN\\JRPDV\\bin\\JRPDVICONE.ico";
        /// <summary>
        /// The two ...Descompactado paths assume the archive unpacks to a JRPDVREF folder that
        /// holds JRSystem and ecf subfolders.
        /// </summary>
        public const string CaminhoDoProgramaDescompactado = "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\JRPDVREF\\JRSystem\\";
        public const string CaminhoDoBancoDescompactado = "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\JRPDVREF\\ecf\\";
        /// <summary>
        /// Connection settings files read when the ecf and raltero ODBC data sources are
        /// registered.
        /// </summary>
        public const string CaminhoArquivoODBCECF = "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\ODBCECF.txt";
        public const string CaminhoArquivoODBCGSN = "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\ODBCGSN.txt";
        public const string NomeAtalhoTecnico = "VALLAREN Técnico";
        public const string CaminhoAtalhoTecnico = "C:\\JRSystem\\BIN\\JRPDVTEC\\Release\\JRTecnico.WPF.exe";
        public const string CaminhoIconeAtalhoTecnico = "C:\\JRSystem\\BIN\\JRPDVTEC\\Release\\PDV Icone.ico";
        /// <summary>
        /// The NFCE technician pair lies in BIN\JRPDV\bin, and both the target and the icon entry
        /// name the executable itself.
        /// </summary>
        public const string CaminhoAtalhoTecnicoNFCE = "C:\\JRSystem\\BIN\\JRPDV\\bin\\JRTecnico.WPF.exe";
        public const string CaminhoIconeAtalhoTecnicoNFCE = "C:\\JRSystem\\BIN\\JRPDV\\bin\\JRTecnico.WPF.exe";
        public const string DownloadJRatjrsystemUrl = "http://www.pdvdownloads.example/AtualizadorPDVECF.exe";
        public const string DownloadJRatjrsystemCaminho = "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\AtualizadorPDVECF.exe";

        /// <summary>
        /// This dump is loaded only when no ecf database folder exists; the NFCE dump sits beside
        /// it under BancosOriginais.
        /// </summary>
        public const string CaminhoDumpECF = "C:\\JRPDV\\JRPainel\\BancosOriginais\\ECFOriginal.sql";
    }
}
