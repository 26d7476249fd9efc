/*
 * Plain data holder for one application's name, download URL, installation file details and latest
 * version and date. The constructor sets the name and starts UltimaVersao as an empty string.
 */
using System;

namespace IntegracaoGSNAPI.Dominio.Entidades
{
    public class Aplicativo
    {
        public Aplicativo(string nome)
        {
            Nome = nome;
            // The other string properties stay null until assigned.
            UltimaVersao = "";
        }
        public string Nome { get; set; }
        public string UrlDownload { get; set; }

        public string NomeArquivoInstalacao { get; set; }

        public string FormatoArquivoInstalacao { get; set; }

        public DateTime UltimaVersaoData { get; set; }
        public string UltimaVersao { get; set; }
        public string UltimaSubVersao { get; set; }
    }
}
