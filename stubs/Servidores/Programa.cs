// Stand-in for the outside servers the project calls (not the real services): the update/label/log
// server (port 9810), the SEFAZ web services (9820), the NFS-e city hall services (9830) and the
// Google Drive API (9840). Every route is a method marked [Rota] or [Operacao] in the files of this
// folder; each answers from what it receives and keeps. Start: mono Servidores.exe
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Xml;

namespace Servidores
{
    /// <summary>An HTTP route: server name ("JR", "SEFAZ", "NFSE", "DRIVE"), method and path ("*" ends a prefix).</summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public class RotaAttribute : Attribute
    {
        public string Servidor, Metodo, Caminho;
        public RotaAttribute(string servidor, string metodo, string caminho) { Servidor = servidor; Metodo = metodo; Caminho = caminho; }
    }

    /// <summary>A SOAP operation of a server, by the local name of the first element in the SOAP Body.</summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public class OperacaoAttribute : Attribute
    {
        public string Servidor, Nome;
        public OperacaoAttribute(string servidor, string nome) { Servidor = servidor; Nome = nome; }
    }

    public class Contexto
    {
        public HttpListenerRequest Requisicao;
        public HttpListenerResponse Resposta;
        public string Corpo;
        public byte[] CorpoEmBytes;
        public string Caminho => Requisicao.Url.AbsolutePath;
        public string Parametro(string nome) => Requisicao.QueryString[nome];

        public void Responder(string texto, string tipo = "application/json", int status = 200)
        {
            var bytes = Encoding.UTF8.GetBytes(texto ?? "");
            Resposta.StatusCode = status;
            Resposta.ContentType = tipo + "; charset=utf-8";
            Resposta.ContentLength64 = bytes.Length;
            Resposta.OutputStream.Write(bytes, 0, bytes.Length);
        }

        public void ResponderJson(object valor, int status = 200) => Responder(Newtonsoft.Json.JsonConvert.SerializeObject(valor), "application/json", status);

        public void ResponderArquivo(byte[] bytes, string tipo = "application/octet-stream")
        {
            Resposta.ContentType = tipo;
            Resposta.ContentLength64 = bytes.Length;
            Resposta.OutputStream.Write(bytes, 0, bytes.Length);
        }
    }

    public static class Programa
    {
        public static readonly Dictionary<string, int> Portas = new Dictionary<string, int>
        {
            { "JR", 9810 }, { "SEFAZ", 9820 }, { "NFSE", 9830 }, { "DRIVE", 9840 }
        };

        public static int Main(string[] args)
        {
            var metodos = typeof(Programa).Assembly.GetTypes().SelectMany(t => t.GetMethods(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic)).ToList();
            var rotas = metodos.SelectMany(m => m.GetCustomAttributes<RotaAttribute>().Select(a => (a, m))).ToList();
            var operacoes = metodos.SelectMany(m => m.GetCustomAttributes<OperacaoAttribute>().Select(a => (a, m))).ToList();
            var threads = new List<Thread>();
            foreach (var servidor in Portas)
            {
                var ouvinte = new HttpListener();
                // The listener binds only to the loopback address over plain HTTP on the fixed
                // port of each server, so unlike the real SEFAZ, city hall and Google Drive
                // services it answers only clients on the same machine and has no TLS.
                ouvinte.Prefixes.Add($"http://127.0.0.1:{servidor.Value}/");
                ouvinte.Start();
                var minhasRotas = rotas.Where(r => r.a.Servidor == servidor.Key).ToList();
                var minhasOperacoes = operacoes.Where(o => o.a.Servidor == servidor.Key).ToDictionary(o => o.a.Nome, o => o.m);
                var t = new Thread(() => Ouvir(ouvinte, minhasRotas, minhasOperacoes)) { IsBackground = false };
                t.Start();
                threads.Add(t);
                Console.WriteLine($"{servidor.Key} em http://127.0.0.1:{servidor.Value}/");
            }
            threads.ForEach(t => t.Join());
            return 0;
        }

        private static void Ouvir(HttpListener ouvinte, List<(RotaAttribute a, MethodInfo m)> rotas, Dictionary<string, MethodInfo> operacoes)
        {
            while (true)
            {
                var http = ouvinte.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Atender(http, rotas, operacoes));
            }
        }

        private static readonly object _trava = new object();

        private static void Atender(HttpListenerContext http, List<(RotaAttribute a, MethodInfo m)> rotas, Dictionary<string, MethodInfo> operacoes)
        {
            var c = new Contexto { Requisicao = http.Request, Resposta = http.Response };
            try
            {
                using (var bytes = new MemoryStream())
                {
                    http.Request.InputStream.CopyTo(bytes);
                    c.CorpoEmBytes = bytes.ToArray();
                    c.Corpo = new StreamReader(new MemoryStream(c.CorpoEmBytes), Encoding.UTF8).ReadToEnd();
                }
                lock (_trava)
                {
                    var caminho = c.Caminho.TrimEnd('/');
                    var rota = rotas.FirstOrDefault(r => r.a.Metodo == http.Request.HttpMethod && Casa(r.a.Caminho, caminho));
                    if (rota.m != null)
                        rota.m.Invoke(null, new object[] { c });
                    else if (operacoes.Count > 0 && http.Request.HttpMethod == "POST" && c.Corpo.Contains("Envelope"))
                        Soap(c, operacoes);
                    else
                        c.Responder("{\"erro\":\"rota desconhecida\"}", "application/json", 404);
                }
            }
            catch (Exception ex)
            {
                var erro = ex is TargetInvocationException && ex.InnerException != null ? ex.InnerException : ex;
                Console.Error.WriteLine(erro);
                try { c.Responder(erro.Message, "text/plain", 500); } catch { }
            }
            finally
            {
                try { http.Response.Close(); } catch { }
            }
        }

        private static bool Casa(string modelo, string caminho)
        {
            modelo = modelo.TrimEnd('/');
            return modelo.EndsWith("*")
                ? caminho.StartsWith(modelo.TrimEnd('*'), StringComparison.OrdinalIgnoreCase)
                : string.Equals(modelo, caminho, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Reads the SOAP envelope (1.1 or 1.2), calls the operation named by the first element of the Body
        /// with (Contexto, XmlElement operation, XmlElement header or null) and wraps the XML it returns
        /// in an envelope of the same version.
        /// </summary>
        private static void Soap(Contexto c, Dictionary<string, MethodInfo> operacoes)
        {
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.LoadXml(c.Corpo);
            var envelope = doc.DocumentElement;
            var ns = envelope.NamespaceURI;
            XmlElement header = null, corpo = null;
            foreach (XmlNode n in envelope.ChildNodes)
                if (n is XmlElement e) { if (e.LocalName == "Header") header = e; else if (e.LocalName == "Body") corpo = e; }
            var operacao = corpo?.ChildNodes.OfType<XmlElement>().FirstOrDefault();
            if (operacao == null || !operacoes.TryGetValue(operacao.LocalName, out var metodo))
            {
                c.Responder(Envelope(ns, $"<Fault xmlns=\"{ns}\"><faultstring>operação desconhecida: {operacao?.LocalName}</faultstring></Fault>"), TipoSoap(ns), 500);
                return;
            }
            var resposta = (string)metodo.Invoke(null, new object[] { c, operacao, header });
            c.Responder(Envelope(ns, resposta), TipoSoap(ns));
        }

        private static string TipoSoap(string ns) => ns == "http://www.w3.org/2003/05/soap-envelope" ? "application/soap+xml" : "text/xml";

        private static string Envelope(string ns, string corpo) =>
            $"<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"{ns}\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\"><soap:Body>{corpo}</soap:Body></soap:Envelope>";
    }
}
