/*
 * Holds one installer's name and URL, read from the JSON keys nome and url.
 */
using Newtonsoft.Json;

namespace IntegracaoGSNAPI.Dominio.Entidades
{
    public class Instalador
    {
        [JsonProperty("nome")]
        public string Nome { get; set; }
        [JsonProperty("url")]
        public string URL { get; set; }
    }
}
