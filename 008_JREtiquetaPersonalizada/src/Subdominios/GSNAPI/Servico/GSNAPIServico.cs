/*
 * HTTP client for the remote label server. Before each request, VerificarServidores probes the
 * candidate URLs in order and takes the base address from the first one that answers. Requests use
 * a relative path that resolves against that base. The GET turns a successful JSON body into a
 * list of registrations. The POST sends the list as JSON and throws when the status is not a
 * success.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Net.Http.Headers;
using Newtonsoft.Json;
using JR_EtiquetaPersonalizada.Dominio.Entidades;

namespace JR_EtiquetaPersonalizada.Subdominios.GSNAPI.Servico
{
    internal class GSNAPIServico
    {
        /// <summary>
        /// Each URL goes through ApontarServidor once, when the type is first used, so a later
        /// change to the environment variable has no effect. List order is probing order.
        /// </summary>
        private static List<string> _servidores = new List<string>() { "http://sys.servidor-etiquetas.example:9810/api/empresa", "http://192.168.0.13:9810/api/empresa" }.ConvertAll(ApontarServidor);

        // JRSERVIDOR_URL, where set, replaces the scheme, host and port of every server tried.
        private static string ApontarServidor(string url)
        {
            var servidor = Environment.GetEnvironmentVariable("JRSERVIDOR_URL");
            return string.IsNullOrEmpty(servidor) ? url : servidor.TrimEnd('/') + new Uri(url).PathAndQuery;
        }

        HttpClient _clientHttp = new HttpClient();
        public GSNAPIServico()
        {
            // Set once per instance, so both requests ask for a JSON response.
            _clientHttp.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
        }

        public IEnumerable<CadastroDeEtiquetaPersonalizada> ObterListaDeCadastrosDeEtiquetasPersonalizadas()
        {
            var lista = new List<CadastroDeEtiquetaPersonalizada>();
            VerificarServidores();

            // The relative path resolves against the BaseAddress chosen by VerificarServidores,
            // and .Result blocks until the response arrives.
            HttpResponseMessage response = _clientHttp.GetAsync("/api/EtiquetaPersonalizada").Result;
            var result = response.Content.ReadAsStringAsync().Result;
            // A non-success status yields the empty list instead of an exception.
            if (response.IsSuccessStatusCode)
            {
                lista = JsonConvert.DeserializeObject<List<CadastroDeEtiquetaPersonalizada>>(result);
            }
            return lista;
        }

        public void EnviarListaDeCadastrosDeEtiquetasPersonalizadas(IEnumerable<CadastroDeEtiquetaPersonalizada> lista)
        {
            VerificarServidores();

            // A rejected upload raises its HTTP status, which the caller's catch reports.
            HttpResponseMessage response = _clientHttp.PostAsJsonAsync("/api/EtiquetaPersonalizada", lista).Result;
            var result = response.Content.ReadAsStringAsync().Result;
            response.EnsureSuccessStatusCode();
        }

        private void VerificarServidores()
        {
            foreach (var servidor in _servidores)
            {
                if (VerificarInternet(servidor))
                {
                    if (_clientHttp.BaseAddress == null)
                        _clientHttp.BaseAddress = new Uri(servidor.Substring(0, servidor.LastIndexOf("/api/empresa")));

                    return;
                }
            }
            // Thrown when no candidate responded; callers report it through TratarErro.
            throw new Exception("Não foi possível estabelecer conexão com o servidor");
        }

        private bool VerificarInternet(string servidor)
        {
            System.Net.WebRequest request = System.Net.WebRequest.Create(new Uri(servidor));
            try
            {
                // Any response obtained without an exception counts as reachable. WebRequest
                // raises on error statuses and connection failures, and the catch turns those into
                // false.
                var result = request.GetResponse();
                result.Close();
                request = null;
                return true;
            }
            catch
            {
                return false;
            }
        }
    }
}
