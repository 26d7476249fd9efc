/*
 * Holds one update-log entry for an application: its name, version, subversion, history text and
 * update date.
 */
using System;

namespace IntegracaoGSNAPI.Dominio.Entidades
{
    public class LogAplicativo
    {
        public string Nome { get; set; }
        public string Versao { get; set; }
        public string SubVersao { get; set; }
        public string Historico { get; set; }
        public DateTime DataAtualizacao { get; set; }
    }
}
