/*
 * Shared steps for installing, updating and removing the PDV ECF product, each written as a
 * parameterless method that a subclass places in its step list. Downloads land in
 * C:\RALTERO\TempDownloadJR\JRPDVECF\ and are extracted there, and the program folder is then
 * moved to C:\JRSystem\. The ODBC setup reads text files from that same staging folder, so it has
 * to run before ExcluirArquivosTemporarios deletes it. The MySQL and ODBC installer services are
 * created in the constructor and kept for subclasses to check.
 */
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.MySQL;
using JRUtilitariosDeInstalacao.Subdominio.ODBC;
using Compartilhado.Servicos;
using Compartilhado.Util;
using static Compartilhado.Servicos.MetodosPublicos;

namespace JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Dominio.Entidades
{
    public abstract class BaseUtilitarioJRPDVECF : BaseUtilitario
    {
        /// <summary>
        /// Built once per instance in the constructor; the installers pass both to
        /// VerificarInstalacao before running their steps.
        /// </summary>
        protected InstaladorMySQLServico _servicoMysql;
        protected InstaladorODBCServico _servicoODBC;

        /// <summary>
        /// A null, empty or whitespace name falls back to the default product name, so subclasses
        /// that pass "" get the ECF name while the NFCE base passes its own.
        /// </summary>
        public BaseUtilitarioJRPDVECF(string nome = "") : base(string.IsNullOrWhiteSpace(nome) ? "VALLAREN PDV ECF" : nome)
        {
            _servicoODBC = new InstaladorODBCServico();
            _servicoMysql = new InstaladorMySQLServico();
        }

        protected override void BaixarArquivosTemporarios()
        {
            // Replaces the base download with the single REF package; progress for it ends at 50,
            // counted from the trailing value 0.
            BaixarArquivos(
            urlDeDownload: ConstantesJRUtilitario.ObterURLdoInstalador("VALLAREN PDV REF"),
            caminhoDestinoProDownload: "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\JRPDVECF.zip",
            percentualConcluidoAoFinalizar: 50, 0);
        }

        protected void BaixarArquivosTemporariosAtualizador()
        {
            BaixarArquivos(
            urlDeDownload: ConstantesJRUtilitario.ObterURLdoInstalador("AT VALLAREN PDV ECF"),
            caminhoDestinoProDownload: "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\AtualizadorPDVECF.exe",
            percentualConcluidoAoFinalizar: 50, 0);
        }

        protected void ExecutarAtualizador()
        {
            // Runs the updater from the path BaixarArquivosTemporariosAtualizador writes to, so
            // that download has to come first.
            ExecutarPrograma("C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\AtualizadorPDVECF.exe");
        }

        protected virtual void ExtrairArquivosTemporarios()
        {
            // Extracts into the staging folder itself; MovendoArquivosParaPastaInstalacao expects
            // a JRPDVREF\JRSystem\ tree to appear there afterwards.
            UtilTratarArquivos.ExtrairArquivoZip("C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\JRPDVECF.zip", "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\");
        }

        protected void MovendoArquivosParaPastaInstalacao()
        {
            // Wait() blocks until the move finishes, so later steps such as shortcut creation find
            // the files under C:\JRSystem\.
            UtilTratarArquivos.MoverPasta("C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\JRPDVREF\\JRSystem\\", "C:\\JRSystem\\").Wait();
        }

        protected void AdicionarConexaoDoBancoODBC()
        {
            // These file paths are the same ones given to the connection dialogs in the
            // installers; the data source names are "raltero" and "ecf".
            UtilPowerShell.AdicionarConexaoODBC("raltero", "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\ODBCGSN.txt", true);
            UtilPowerShell.AdicionarConexaoODBC("ecf", "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\ODBCECF.txt", true);
        }

        protected void AdicionarIconeNaAreaDetrabalho()
        {
            AdicionarAtalhoNoWindows("VALLAREN FRENTE CAIXA", "C:\\JRSystem\\BIN\\JRPDV\\bin\\JRPDV.exe", "C:\\JRSystem\\BIN\\JRPDV\\bin\\JRPDVICONE.ico");
            // The ECF technician shortcut points into BIN\JRPDVTEC\Release, while the NFCE variant
            // below points into BIN\JRPDV\bin.
            AdicionarAtalhoNoWindows("VALLAREN Técnico", "C:\\JRSystem\\BIN\\JRPDVTEC\\Release\\JRTecnico.WPF.exe", "C:\\JRSystem\\BIN\\JRPDVTEC\\Release\\PDV Icone.ico");
        }

        protected void AdicionarIconeNaAreaDetrabalhoNFCE()
        {
            AdicionarAtalhoNoWindows("VALLAREN FRENTE CAIXA", "C:\\JRSystem\\BIN\\JRPDV\\bin\\JRPDV.exe", "C:\\JRSystem\\BIN\\JRPDV\\bin\\JRPDVICONE.ico");
            AdicionarAtalhoNoWindows("VALLAREN Técnico", "C:\\JRSystem\\BIN\\JRPDV\\bin\\JRTecnico.WPF.exe",
            "C:\\JRSystem\\BIN\\JRPDV\\bin\\JRTecnico.WPF.exe");
        }

        protected void ExcluirArquivosTemporarios()
        {
            // Removes the whole staging folder, including the downloaded archive, the updater
            // executables and the ODBC text files.
            UtilTratarArquivos.ExcluirPasta("C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\").Wait();
        }

        protected void ExcluirPastaJRSistem()
        {
            // Deletes the entire installation root, not just the PDV subfolders.
            UtilTratarArquivos.ExcluirPasta("C:\\JRSystem\\").Wait();
        }

        protected void CriarBancoECF(bool ehNFCE)
        {
            // The dump runs only when C:\MySQL\Data\ecf is absent, so an existing database is left
            // alone; for example, ehNFCE true with no ecf folder loads NFCEOriginal.SQL, and with
            // the folder present nothing runs.
            if (!UtilTratarArquivos.ObterSeArquivoOUPastaExiste("C:\\MySQL\\Data\\ecf"))
                UtilMySQL.ExecutarDumpBanco(ehNFCE ? "C:\\JRPDV\\JRPainel\\BancosOriginais\\NFCEOriginal.SQL" : "C:\\JRPDV\\JRPainel\\BancosOriginais\\ECFOriginal.sql");
        }
    }
}
