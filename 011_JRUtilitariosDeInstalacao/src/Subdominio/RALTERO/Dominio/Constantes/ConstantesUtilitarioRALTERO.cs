namespace JRUtilitariosDeInstalacao.Subdominio.RALTERO.Dominio.Constantes
{
    public class ConstantesUtilitarioRALTERO
    {
        public const string Nome = "RALTERO";
        public const string NomeDoProcesso = "RALTERO";

        /// <summary>
        /// Pasta do VALLAREN Gerente.
        /// </summary>
        public const string CaminhoDaPasta = @"C:\RALTERO\";
        public const string CaminhoExecutavel = @"C:\RALTERO\RALTERO.exe";
        public const string CaminhoIcone = @"C:\RALTERO\RALTERO.ico";
        public const string CaminhoReload = @"C:\RALTERO\Reload.bat";
        public const string CaminhoPastaNFE = @"C:\RALTERO\NFE\";

        /// <summary>
        /// Primeira linha: "versão, data"; o arquivo tem ao menos duas linhas.
        /// </summary>
        public const string CaminhoSobre = @"C:\RALTERO\Sobre.txt";

        /// <summary>
        /// Pasta das dlls registradas no Windows; a atualização pode trazer novas dentro de DLLs\.
        /// </summary>
        public const string CaminhoDLLs = @"C:\RALTERO\DLLs\";

        public const string PastaTemporaria = @"C:\RALTERO\TempDownloadJR\RALTERO\";
        public const string CaminhoDownload = PastaTemporaria + "atjr.zip";
        public const string CaminhoDescompactado = PastaTemporaria + @"atjr\";
        public const string CaminhoDownloadDLLs = PastaTemporaria + "dlls.zip";
        public const string CaminhoArquivoODBCGSN = PastaTemporaria + "ODBCGSN.txt";

        public const string CaminhoDumpRALTERO = @"C:\JRPDV\JRPainel\BancosOriginais\RALTEROOriginal.sql";
        public const string CaminhoBancoRALTERO = @"C:\MySQL\Data\raltero";
    }
}
