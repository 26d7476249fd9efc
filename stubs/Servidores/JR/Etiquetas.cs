// Stand-in for the label server's routes on port 9810 (not the real server): keeps the custom labels
// it is sent, one per GUID, and returns them all.
using Newtonsoft.Json.Linq;
using System.Collections.Generic;

namespace Servidores.JR
{
    public static class Etiquetas
    {
        private static readonly Dictionary<string, JToken> _etiquetas = new Dictionary<string, JToken>();

        [Rota("JR", "GET", "/api/EtiquetaPersonalizada")]
        public static void Listar(Contexto c) => c.ResponderJson(_etiquetas.Values);

        [Rota("JR", "POST", "/api/EtiquetaPersonalizada")]
        public static void Gravar(Contexto c)
        {
            foreach (var etiqueta in JArray.Parse(c.Corpo))
                _etiquetas[(string)etiqueta["GUID"]] = etiqueta;
            c.Responder("", "application/json", 201);
        }
    }
}
