/*
 * Sends each LogDeErro as indented JSON in an HTTP POST to a SacLogs endpoint, under a base
 * address fixed when the instance is built.
 */
using Newtonsoft.Json;
using System;
using System.Net.Http;
using System.Text;
using UtilTratarErros.Dominio.Entidades;
using UtilTratarErros.Dominio.Interfaces;

namespace UtilTratarErros.Infra
{
    internal class ApiLogInfra : IUtilTratarErrosInfra
    {
        /// <summary>
        /// One client per instance, reused for every post that this sink makes.
        /// </summary>
        private readonly HttpClient _client = new HttpClient();

        public ApiLogInfra()
        {
            // JRSERVIDOR_URL, where set, replaces the scheme, host and port of the log server.
            var servidor = Environment.GetEnvironmentVariable("JRSERVIDOR_URL");
            _client.BaseAddress = new Uri(String.IsNullOrEmpty(servidor) ? "http://logs.example:9810/api" : servidor.TrimEnd('/') + "/api");
        }
        public void RegistrarLog(LogDeErro log)
        {
            try
            {
                var objetoSerializado = JsonConvert.SerializeObject(log, Formatting.Indented, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore });
                StringContent conteudo = new StringContent(objetoSerializado, Encoding.UTF8, "application/json");

                // The base address already ends in '/api', so the request goes to
                // '.../api/SacLogs'. .Result blocks the calling thread until the response arrives,
                // and any exception in this block is swallowed, so this method does not throw to
                // the caller.
                var response = _client.PostAsync($"{_client.BaseAddress}/SacLogs", conteudo).Result;
            }
            catch { }
        }
    }
}
