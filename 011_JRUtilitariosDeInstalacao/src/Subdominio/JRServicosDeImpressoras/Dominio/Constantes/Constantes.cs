/*
 * Holds fixed names, URLs and paths for the PDV NFCE package and for the printer service.
 */
namespace JRUtilitariosDeInstalacao.Subdominio.JRServicosDeImpressoras.Dominio.Constantes
{
    /// <summary>
    /// The PDV package and its XSD zip both download into the TempDownloadJR\JRPDVECF subfolder.
    /// The XSD files target C:\JRSystem\NFCe, and DumpNFCE points into the panel's install folder.
    /// </summary>
    public class ConstantesUtilitarioJRPDVNFCE
    {
        public const string Nome = "VALLAREN PDV NFCE";
        public const string DownloadUrl = "http://www.downloads.example/atnfce.exe";
        public const string DownloadUrlPastaXSD =
            "http://www.downloads.example/xsd.zip";
        public const string DownloadDestinoPastaXSD =
           @"C:\RALTERO\TempDownloadJR\JRPDVECF\xsd.zip";
        public const string CaminhoPastaXSD =
           @"C:\JRSystem\NFCe\";
        public const string DownloadDestino = @"C:\RALTERO\TempDownloadJR\JRPDVECF\atnfce.exe";
        public const string DumpNFCE = @"C:\JRPDV\JRPainel\BancosOriginais\NFCEOriginal.SQL";
    }

    /// <summary>
    /// The current printer service lives under C:\RALTERO\JRServicoImpressao, while the names and
    /// paths ending in Antigo refer to an older service name and folder.
    /// </summary>
    public class ConstantesUtilitarioJRServicoDeImpressao
    {
        public const string Nome = "VALLAREN Servico De Impressão";
        public const string NomeDoServico = "JRServicoImpressao";
        public const string NomeDoServicoAntigo = "Service1";
        public const string NomeDoExecutavel = "JrServicoImpressao.exe";
        public const string DownloadDestinoTemporario = @"C:\RALTERO\TempDownloadJR\JRServicoImpressao.zip";
        public const string CaminhoInstalacao = @"C:\RALTERO\JRServicoImpressao\";
        public const string CaminhoDestino = @"C:\RALTERO\";
        public const string CaminhoAntigo = @"C:\ServicoImpressorasJrRestaurante\";
        public const string CaminhoArquivoImpressoras = @"C:\RALTERO\JRServicoImpressao\Impressoras\";
        public const string CaminhoArquivoImpressorasAntigo = @"C:\ServicoImpressorasJrRestaurante\Impressoras\Impressoras\";
        public const string CaminhoArquivoVersao = @"C:\RALTERO\JRServicoImpressao\Versao.txt";
        public const string ArquivoDeConfiguracao = "ImpressorasRede.txt";
        public const string CaminhoTemporario = @"C:\RALTERO\TempDownloadJR\";
        /// <summary>
        /// The extracted folder sits inside CaminhoTemporario and has the same name as the zip in
        /// DownloadDestinoTemporario.
        /// </summary>
        public const string CaminhoTemporarioExtraido = @"C:\RALTERO\TempDownloadJR\JRServicoImpressao\";
        /// <summary>
        /// Lists four printer model names, in this order.
        /// </summary>
        public static string[] ListaDeModelos = new string[]
        {
            "EPSONT20",
            "EPSON",
            "BEMATECH",
            "DARUMA"
        };
    }
}
