/*
 * Reads and writes INI file entries through the Windows profile-string functions in kernel32.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace Compartilhado.Util
{
    public static class UtilTratarArquivoIni
    {
        [DllImport("kernel32.dll")]
        public static extern uint GetPrivateProfileString(string lpAppName,string lpKeyName,string lpDefault,StringBuilder lpReturnedString,int nSize,string lpFileName);

        [DllImport("kernel32.dll")]
        private static extern bool WritePrivateProfileString(string lpAppName,string lpKeyName,string lpString,string lpFileName);

        public static string ObterPropriedadeDaIni(string caminhoDoArquivo,string secao,string chave)
        {
            // The API writes at most 499 characters plus a terminator into this buffer. A missing
            // key or file gives the empty default.
            StringBuilder retVal = new StringBuilder(500);
            GetPrivateProfileString(secao,chave,"",retVal,retVal.Capacity,caminhoDoArquivo);
            return retVal.ToString();
        }

        /// <summary>
        /// Under the API, a null valor removes the key from the section.
        /// </summary>
        public static void GravarPropriedadeDaIni(string caminhoDoArquivo,string secao,string chave,string valor)
        {
            WritePrivateProfileString(secao,chave,valor,caminhoDoArquivo);
        }

    }
}
