/*
 * Error record that ApiLogInfra sends as JSON; the exception object itself is excluded, and only
 * its ToString text travels, in Log.
 */
using Newtonsoft.Json;
using System;

namespace UtilTratarErros.Dominio.Entidades
{
    public class LogDeErro
    {
        public string NomeAplicacao { get; set; }
        public string VersaoDoSistema { get; set; }
        public string NomeComputador { get; set; }
        public string AnyDesk { get; set; }
        public string ClienteNomeFantasia { get; set; }
        public string ClienteRazaoSocial { get; set; }
        public string ClienteCidade { get; set; }
        public string ClienteCnpjCpf { get; set; }
        public string ClienteInscricaoEstadual { get; set; }
        public string CodigoPaf { get; set; }
        public string SerialImpressora { get; set; }
        /// <summary>
        /// Computed from Erro on every read, so Erro must be set before the record is serialized or
        /// read; if it is null, the read throws.
        /// </summary>
        public string Log { get { return Erro.ToString(); } }
        [JsonIgnore]
        public Exception Erro { get; set; }
    }
}
