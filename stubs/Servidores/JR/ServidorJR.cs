// Stand-in for the update/log server on port 9810 (not the real server): the programs with their
// latest versions and update logs come from aplicativos.json beside the program; the installer
// addresses point back at this stand-in; the logs posted to /api/SacLogs are kept and can be read back.
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Servidores.JR
{
    public static class ServidorJR
    {
        private static readonly List<JToken> _logs = new List<JToken>();

        public static JObject Dados => JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JR", "aplicativos.json")));

        [Rota("JR", "GET", "/api/empresa")]
        public static void Empresa(Contexto c) => c.ResponderJson(Dados["empresa"]);

        [Rota("JR", "GET", "/api/aplicativosjr")]
        public static void Aplicativos(Contexto c)
        {
            var aplicativos = (JArray)Dados["aplicativos"];
            var nome = c.Parametro("nome");
            if (nome == null)
            {
                c.ResponderJson(aplicativos.Select(a => { var copia = (JObject)a.DeepClone(); copia.Remove("Historico"); return copia; }));
                return;
            }
            var aplicativo = aplicativos.FirstOrDefault(a => string.Equals((string)a["Nome"], nome, StringComparison.OrdinalIgnoreCase));
            c.ResponderJson(aplicativo == null ? new JArray() : new JArray(aplicativo["Historico"].Select(h => { var log = (JObject)h.DeepClone(); log["Nome"] = aplicativo["Nome"]; return log; })));
        }

        [Rota("JR", "GET", "/api/aplicativosjr/url")]
        public static void Instaladores(Contexto c)
        {
            var servidor = $"http://{c.Requisicao.Url.Authority}/arquivos/";
            c.ResponderJson(Dados["instaladores"].Select(i => new { nome = (string)i["nome"], url = servidor + Uri.EscapeDataString((string)i["arquivo"]) }));
        }

        [Rota("JR", "POST", "/api/SacLogs")]
        public static void GravarLog(Contexto c)
        {
            _logs.Add(JToken.Parse(c.Corpo));
            c.Responder("", "application/json", 201);
        }

        [Rota("JR", "GET", "/api/SacLogs")]
        public static void Logs(Contexto c) => c.ResponderJson(_logs);
    }
}
