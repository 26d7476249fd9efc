/*
 * Fetches application lists, update logs and installer links as JSON over HTTP, blocking on each
 * request. Every public method first calls VerificarServidores. It probes the server list in order
 * and, on the first server that answers, sets the shared HttpClient's base address, which later
 * calls keep. Requests then use relative paths against that address, and a non-success status
 * yields an empty list. If no server answers, a RetornoErro is thrown before any request is sent.
 */
using IntegracaoGSNAPI.Dominio.Entidades;
using IntegracaoGSNAPI.Dominio.Interfaces;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;

namespace IntegracaoGSNAPI.Servico
{
    public class GSNAPIServico : IGSNAPIServico
    {
        /// <summary>
        /// Built once when the class is first initialised, so the environment variable is read only
        /// then and later changes to it are not seen.
        /// </summary>
        private static List<string> _servidores = new List<string>()
        {
            "http://sys.servidor-atualizacao.example:9810/api/empresa",
            "http://192.168.0.13:9810/api/empresa"
        }.Select(ApontarServidor).ToList();

        // JRSERVIDOR_URL, where set, replaces the scheme, host and port of every server tried.
        private static string ApontarServidor(string url)
        {
            var servidor = System.Environment.GetEnvironmentVariable("JRSERVIDOR_URL");
            return string.IsNullOrEmpty(servidor) ? url : servidor.TrimEnd('/') + new System.Uri(url).PathAndQuery;
        }

        /// <summary>
        /// Per-instance client whose base address, once set, serves every later request of this
        /// instance.
        /// </summary>
        private HttpClient _clientHttp = new HttpClient();

        public GSNAPIServico()
        {
            _clientHttp.DefaultRequestHeaders.Accept.Add(new MediaTypeWithQualityHeaderValue("application/json"));
        }
        public IEnumerable<Aplicativo> ObterListaDeAplicativosJR()
        {
            List<Aplicativo> listAplicativos = new List<Aplicativo>();
            VerificarServidores();

            // The body is read before the status is checked and is discarded on failure.
            var response = _clientHttp.GetAsync("/api/aplicativosjr").Result;
            var content = response.Content.ReadAsStringAsync().Result;
            if (response.IsSuccessStatusCode)
            {
                listAplicativos = JsonConvert.DeserializeObject<List<Aplicativo>>(content);
            }

            return listAplicativos;
        }

        public IEnumerable<LogAplicativo> ObterLogDeAtualizacao(string nome)
        {
            List<LogAplicativo> listaLog = new List<LogAplicativo>();
            VerificarServidores();

            var response = _clientHttp.GetAsync("/api/aplicativosjr?nome=" + nome).Result;
            var content = response.Content.ReadAsStringAsync().Result;
            if (response.IsSuccessStatusCode)
            {
                listaLog = JsonConvert.DeserializeObject<List<LogAplicativo>>(content);
            }

            return listaLog;
        }

        public IEnumerable<Instalador> ObterListaDeInstaladores()
        {
            List<Instalador> lstInstaladore = new List<Instalador>();
            VerificarServidores();

            var response = _clientHttp.GetAsync("/api/aplicativosjr/url").Result;
            var content = response.Content.ReadAsStringAsync().Result;
            if (response.IsSuccessStatusCode)
            {
                lstInstaladore = JsonConvert.DeserializeObject<List<Instalador>>(content);
            }

            return lstInstaladore;
        }

        private void VerificarServidores()
        {
            foreach (var url in _servidores)
            {
                // Probing runs on every call, but the first reachable entry wins, and the base
                // address is never changed after it is first set.
                if (VerificarInternet(url))
                {
                    //no servidor base address deve ser setado até hostname para que a integração funcione corretamente
                    if (_clientHttp.BaseAddress == null)
                        _clientHttp.BaseAddress = new System.Uri(url.Substring(0, url.LastIndexOf("/api/empresa")));
                    return;
                }
            }
            throw new UtilTratarErros.Dominio.Entidades.RetornoErro("Não foi possível estabelecer conexão com o servidor", 0, false);
        }

        private bool VerificarInternet(string servidor)
        {
            System.Uri strUri = new System.Uri(servidor);

            // Sends a default request to the full /api/empresa URL, and any exception, including
            // one for an error status, counts as unreachable.
            WebRequest wr = WebRequest.Create(strUri);
            try
            {
                WebResponse ws = wr.GetResponse();
                ws.Close();
                wr = null;
                return true;
            }
            catch
            {
                return false;
            }
        }


    }
}
