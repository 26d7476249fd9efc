/*
 * JSON argument payload that Newtonsoft.Json maps to a connection, recipients, title, body and
 * attachment paths; when connection, title and body are all blank, EhParaVerificarOsDestinatarios
 * reports a request that only checks recipients.
 */
using Newtonsoft.Json;
using System;

namespace JREnvioEmail.Dominio.Entidades
{
    public class ParametrosJson
    {
        [JsonProperty("conexao")]
        public string Conexao { get; set; }

        [JsonProperty("destinatario")]
        public string Destinatario { get; set; }

        [JsonProperty("titulo")]
        public string Titulo { get; set; }

        [JsonProperty("corpo")]
        public string Corpo { get; set; }

        [JsonProperty("anexos")]
        public string[] Anexos { get; set; }

        internal bool EhParaVerificarOsDestinatarios()
        {
            return String.IsNullOrWhiteSpace(Conexao) && String.IsNullOrWhiteSpace(Titulo) && String.IsNullOrWhiteSpace(Corpo);
        }

        public ParametrosJson()
        {
        }
    }
}
