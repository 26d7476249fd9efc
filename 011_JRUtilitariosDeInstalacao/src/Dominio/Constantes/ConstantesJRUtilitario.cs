using System.Collections.Generic;
using System.Linq;

namespace JRUtilitariosDeInstalacao.Dominio.Constantes
{
    public class ConstantesJRUtilitario
    {
        /// <summary>
        /// Pasta onde os programas são salvos.
        /// </summary>
        public static string PastaRALTERO = @"C:\RALTERO\";

        /// <summary>
        /// Caminho para pasta de downloads temporarios das dlls, dos programas.
        /// </summary>
        public static string PastaDownloadTemp = @"C:\RALTERO\TempDownloadJR\";

        /// <summary>
        /// Arquivo com os dados para conexão dos programas, e serviços.
        /// </summary>
        public static string ArquivoConexaoODBC = "ConexaoODBC.txt";

        /// <summary>
        /// Pasta de backup
        /// </summary>
        public static string ArquivoCaminhoDeBackup = $"{ConstantesJRUtilitario.PastaRALTERO}bkptemp\\";

        public const string JrBackup = "VALLAREN BACKUP";
        public const string GSNAPI = "GSNAPI";
        public const string JRSincroniza = "VALLAREN SINCRONIZADOR";
        public const string JRServicoImpressao = "VALLAREN SERVIÇO IMPRESSÃO";
        public const string JRProcessasys = "VALLAREN PROCESSASYS";
        public const string JRPDVECF = "VALLAREN PDV ECF";
        public const string JRPDVNFCE = "VALLAREN PDV NFCE";
        public const string RALTERO = "RALTERO";
        public const string MySQL = "MySQL";
        public const string ODBC = "ODBC";
        public const string JRPainel = "VALLAREN Painel";

        public static IEnumerable<IntegracaoGSNAPI.Dominio.Entidades.Instalador> ListaDeInstaladores = new List<IntegracaoGSNAPI.Dominio.Entidades.Instalador>();

        public static string ObterURLdoInstalador(string nome)
        {
            return ListaDeInstaladores
                    .Where(x => x.Nome == nome)
                    .Select(x => x.URL)
                    .FirstOrDefault() ?? "";
        }
    }
}
