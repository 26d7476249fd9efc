// Stand-in for the Google Drive API v3 and the Gmail API send (port 9840, DRIVE_URL) with the calls 010_JREnvioEmail
// makes: list with a query, create folder, resumable upload (create/update), add parent, delete, batched permissions;
// users.messages.send, whose decoded messages GET /gmail/v1/users/me/messages lists. The sign-in is not rebuilt: any
// well-formed "Authorization: Bearer <token>" (RFC 6750) is taken, a malformed one refused; all stays in memory.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using MimeKit;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Servidores
{
    public static class Drive
    {
        class Arquivo
        {
            public string Id, Nome, Tipo;
            public List<string> Pais = new List<string>();
            public byte[] Conteudo;
            public bool Compartilhado, NaLixeira;
            public DateTime Criado = DateTime.UtcNow, Modificado = DateTime.UtcNow;
            public List<JObject> Permissoes = new List<JObject>();
        }

        class Sessao
        {
            public string IdDoArquivo;
            public JObject Metadados;
            public MemoryStream Recebido = new MemoryStream();
        }

        static readonly Dictionary<string, Arquivo> Arquivos = new Dictionary<string, Arquivo>();
        static readonly Dictionary<string, Sessao> Sessoes = new Dictionary<string, Sessao>();
        static readonly List<object> Enviadas = new List<object>();
        static int _ultimoId;

        static string NovoId() => "drv" + (++_ultimoId).ToString("D6") + Guid.NewGuid().ToString("N").Substring(0, 8);

        static bool Autorizado(Contexto c)
        {
            var autorizacao = c.Requisicao.Headers["Authorization"];
            if (autorizacao != null && Regex.IsMatch(autorizacao, @"^Bearer [A-Za-z0-9\-._~+/]+=*$"))
                return true;
            Erro(c, 401, autorizacao == null ? "Request is missing required authentication credential." : "Request had invalid authentication credentials.", "authError");
            return false;
        }

        static void Erro(Contexto c, int codigo, string mensagem, string motivo) =>
            c.ResponderJson(new { error = new { code = codigo, message = mensagem, errors = new[] { new { reason = motivo, message = mensagem } } } }, codigo);

        static object Json(Arquivo a) => new
        {
            kind = "drive#file", id = a.Id, name = a.Nome, mimeType = a.Tipo, parents = a.Pais,
            size = a.Conteudo?.Length.ToString(), trashed = a.NaLixeira, shared = a.Compartilhado, ownedByMe = true,
            createdTime = a.Criado.ToString("o"), modifiedTime = a.Modificado.ToString("o")
        };

        /// <summary>The client sends its bodies gzipped (Content-Encoding: gzip).</summary>
        static byte[] Bytes(Contexto c)
        {
            if (c.Requisicao.Headers["Content-Encoding"] != "gzip")
                return c.CorpoEmBytes;
            using (var descompactado = new MemoryStream())
            {
                using (var gzip = new GZipStream(new MemoryStream(c.CorpoEmBytes), CompressionMode.Decompress))
                    gzip.CopyTo(descompactado);
                return descompactado.ToArray();
            }
        }

        static string Texto(Contexto c) => Encoding.UTF8.GetString(Bytes(c));

        static JObject Metadados(Contexto c) => string.IsNullOrWhiteSpace(Texto(c)) ? new JObject() : JObject.Parse(Texto(c));

        static string IdDoCaminho(Contexto c, string prefixo) => Uri.UnescapeDataString(c.Caminho.Substring(prefixo.Length).Trim('/').Split('/')[0]);

        /// <summary>
        /// Only the four term forms below, joined by "and", are read, and any other term is refused
        /// with 400, whereas Drive also takes or, not, contains and more; the list is never paged
        /// and the fields parameter is ignored, so every field of every match always comes back.
        /// </summary>
        [Rota("DRIVE", "GET", "/drive/v3/files")]
        static void Listar(Contexto c)
        {
            if (!Autorizado(c)) return;
            var filtros = new List<Func<Arquivo, bool>>();
            var q = c.Parametro("q") ?? "";
            foreach (var termo in Regex.Split(q.Trim(), @"\s+and\s+").Where(t => t != ""))
            {
                Match m;
                if ((m = Regex.Match(termo, @"^name\s*=\s*'((?:[^'\\]|\\.)*)'$")).Success)
                {
                    var nome = Regex.Replace(m.Groups[1].Value, @"\\(.)", "$1");
                    filtros.Add(a => a.Nome == nome);
                }
                else if ((m = Regex.Match(termo, @"^'([^']*)'\s+in\s+parents$")).Success)
                {
                    var pai = m.Groups[1].Value;
                    filtros.Add(a => a.Pais.Contains(pai));
                }
                else if ((m = Regex.Match(termo, @"^trashed\s*=\s*(true|false)$")).Success)
                {
                    var lixeira = m.Groups[1].Value == "true";
                    filtros.Add(a => a.NaLixeira == lixeira);
                }
                else if ((m = Regex.Match(termo, @"^mimeType\s*=\s*'([^']*)'$")).Success)
                {
                    var tipo = m.Groups[1].Value;
                    filtros.Add(a => a.Tipo == tipo);
                }
                else
                {
                    Erro(c, 400, "Invalid Value", "invalid");
                    return;
                }
            }
            var arquivos = Arquivos.Values.Where(a => filtros.All(f => f(a))).OrderBy(a => a.Criado).Select(Json).ToList();
            c.ResponderJson(new { kind = "drive#fileList", incompleteSearch = false, files = arquivos });
        }

        [Rota("DRIVE", "POST", "/drive/v3/files")]
        static void CriarMetadados(Contexto c)
        {
            if (!Autorizado(c)) return;
            var a = Gravar(null, Metadados(c), null);
            c.ResponderJson(Json(a));
        }

        [Rota("DRIVE", "PATCH", "/drive/v3/files/*")]
        static void AtualizarMetadados(Contexto c)
        {
            if (!Autorizado(c)) return;
            if (!Arquivos.TryGetValue(IdDoCaminho(c, "/drive/v3/files"), out var a)) { Erro(c, 404, "File not found.", "notFound"); return; }
            var metadados = Metadados(c);
            if (metadados["parents"] != null) { Erro(c, 403, "The parents field is not directly writable in update requests. Use the addParents and removeParents parameters instead.", "fieldNotWritable"); return; }
            Gravar(a, metadados, null);
            foreach (var pai in (c.Parametro("addParents") ?? "").Split(',').Where(p => p != "" && !a.Pais.Contains(p)))
                a.Pais.Add(pai);
            foreach (var pai in (c.Parametro("removeParents") ?? "").Split(','))
                a.Pais.Remove(pai);
            c.ResponderJson(Json(a));
        }

        [Rota("DRIVE", "DELETE", "/drive/v3/files/*")]
        static void Excluir(Contexto c)
        {
            if (!Autorizado(c)) return;
            if (!Arquivos.Remove(IdDoCaminho(c, "/drive/v3/files"))) { Erro(c, 404, "File not found.", "notFound"); return; }
            c.Responder("", "application/json", 204);
        }

        /// <summary>Starts a resumable upload: POST creates, PATCH /files/{id} replaces the content.</summary>
        [Rota("DRIVE", "POST", "/upload/drive/v3/files")]
        [Rota("DRIVE", "PATCH", "/upload/drive/v3/files/*")]
        static void IniciarEnvio(Contexto c)
        {
            if (!Autorizado(c)) return;
            // Only resumable uploads are taken here, while Drive also takes simple (media) and
            // multipart uploads.
            if (c.Parametro("uploadType") != "resumable") { Erro(c, 400, "Only resumable uploads are served here.", "badRequest"); return; }
            var sessao = new Sessao { Metadados = Metadados(c) };
            if (c.Requisicao.HttpMethod == "PATCH")
            {
                sessao.IdDoArquivo = IdDoCaminho(c, "/upload/drive/v3/files");
                if (!Arquivos.ContainsKey(sessao.IdDoArquivo)) { Erro(c, 404, "File not found.", "notFound"); return; }
                if (sessao.Metadados["parents"] != null) { Erro(c, 403, "The parents field is not directly writable in update requests. Use the addParents and removeParents parameters instead.", "fieldNotWritable"); return; }
            }
            var id = Guid.NewGuid().ToString("N");
            Sessoes[id] = sessao;
            var url = c.Requisicao.Url;
            c.Resposta.AddHeader("Location", $"{url.Scheme}://{url.Authority}/upload/drive/v3/files?uploadType=resumable&upload_id={id}");
            c.Responder("");
        }

        /// <summary>Receives the content of a resumable upload (Content-Range: bytes a-b/total or */total).</summary>
        [Rota("DRIVE", "PUT", "/upload/drive/v3/files*")]
        static void ReceberConteudo(Contexto c)
        {
            if (!Sessoes.TryGetValue(c.Parametro("upload_id") ?? "", out var sessao)) { Erro(c, 404, "Upload session not found.", "notFound"); return; }
            var bytes = Bytes(c);
            var faixa = Regex.Match(c.Requisicao.Headers["Content-Range"] ?? "", @"bytes (\d+)-(\d+)/(\d+|\*)|bytes \*/(\d+)");
            long total = faixa.Groups[3].Success && faixa.Groups[3].Value != "*" ? long.Parse(faixa.Groups[3].Value)
                : faixa.Groups[4].Success ? long.Parse(faixa.Groups[4].Value) : -1;
            // Every PUT body is appended whatever start offset Content-Range gives, so a resent
            // chunk is kept twice; a PUT with no Content-Range never completes and always gets
            // 308, where Drive takes it as the whole content.
            sessao.Recebido.Write(bytes, 0, bytes.Length);
            if (total < 0 || sessao.Recebido.Length < total)
            {
                c.Resposta.AddHeader("Range", "bytes=0-" + (sessao.Recebido.Length - 1));
                c.Responder("", "text/plain", 308);
                return;
            }
            Sessoes.Remove(c.Parametro("upload_id"));
            Arquivos.TryGetValue(sessao.IdDoArquivo ?? "", out var existente);
            c.ResponderJson(Json(Gravar(existente, sessao.Metadados, sessao.Recebido.ToArray())));
        }

        static Arquivo Gravar(Arquivo a, JObject metadados, byte[] conteudo)
        {
            if (a == null)
            {
                a = new Arquivo { Id = NovoId(), Tipo = "application/octet-stream" };
                // With no parents given, a file gets the alias "root" itself as its parent, where
                // Drive reports the actual ID of the root folder.
                a.Pais = metadados["parents"]?.ToObject<List<string>>() ?? new List<string> { "root" };
                Arquivos[a.Id] = a;
            }
            a.Nome = (string)metadados["name"] ?? a.Nome ?? "Untitled";
            a.Tipo = (string)metadados["mimeType"] ?? a.Tipo;
            if (metadados["trashed"] != null) a.NaLixeira = (bool)metadados["trashed"];
            if (conteudo != null) a.Conteudo = conteudo;
            a.Modificado = DateTime.UtcNow;
            return a;
        }

        /// <summary>users.messages.send: the raw message (RFC 822 in base64url) is decoded and kept as sent.</summary>
        [Rota("DRIVE", "POST", "/gmail/v1/users/me/messages/send")]
        static void EnviarMensagem(Contexto c)
        {
            if (!Autorizado(c)) return;
            var raw = ((string)Metadados(c)["raw"] ?? "").Replace('-', '+').Replace('_', '/');
            MimeMessage m;
            try { m = MimeMessage.Load(new MemoryStream(Convert.FromBase64String(raw.PadRight((raw.Length + 3) / 4 * 4, '=')))); }
            catch (FormatException) { Erro(c, 400, "Invalid value for ByteString: raw", "invalidArgument"); return; }
            if (!m.GetRecipients().Any()) { Erro(c, 400, "Recipient address required", "invalidArgument"); return; }
            var id = NovoId();
            var corpo = m.TextBody ?? m.HtmlBody ?? "";
            Enviadas.Add(new
            {
                id, from = m.From.Mailboxes.Select(a => a.Address), to = m.To.Mailboxes.Select(a => a.Address), cc = m.Cc.Mailboxes.Select(a => a.Address),
                subject = m.Subject, body = corpo, links = Regex.Matches(corpo, @"https://drive\.google\.com/file/d/[^\s""<]+").Cast<Match>().Select(l => l.Value)
            });
            c.ResponderJson(new { id, threadId = id, labelIds = new[] { "SENT" } });
        }

        /// <summary>
        /// Unlike Gmail, this needs no Authorization and gives each sent message with its decoded
        /// sender, recipients, subject, body and Drive links, where Gmail's list gives only id and
        /// threadId.
        /// </summary>
        [Rota("DRIVE", "GET", "/gmail/v1/users/me/messages")]
        static void ListarMensagens(Contexto c) => c.ResponderJson(new { messages = Enviadas });

        /// <summary>A batch (multipart/mixed of application/http parts); each part is answered as its own request.</summary>
        [Rota("DRIVE", "POST", "/batch/drive/v3")]
        static void Lote(Contexto c)
        {
            if (!Autorizado(c)) return;
            var limite = Regex.Match(c.Requisicao.ContentType ?? "", "boundary=\"?([^\";]+)").Groups[1].Value;
            var resposta = new StringBuilder();
            var indice = 0;
            foreach (var parte in Texto(c).Split(new[] { "--" + limite }, StringSplitOptions.None).Skip(1))
            {
                if (parte.StartsWith("--")) break;
                var blocos = Regex.Split(parte.Trim('\r', '\n'), @"\r?\n\r?\n");
                var linhaDaRequisicao = blocos.Length > 1 ? blocos[1].Split('\n')[0].Trim() : "";
                var corpo = blocos.Length > 2 ? string.Join("\n\n", blocos.Skip(2)).Trim() : "";
                var (status, json) = AtenderParteDoLote(linhaDaRequisicao, corpo);
                // Each answer's Content-ID is numbered by the part's position rather than echoing
                // the part's own Content-ID, as Google's batch answers do.
                resposta.Append($"--{limite}\r\nContent-Type: application/http\r\nContent-ID: <response-{++indice}>\r\n\r\n")
                    .Append($"HTTP/1.1 {status} {(status == 200 ? "OK" : "Error")}\r\nContent-Type: application/json; charset=UTF-8\r\n\r\n")
                    .Append(json).Append("\r\n");
            }
            resposta.Append($"--{limite}--\r\n");
            c.Responder(resposta.ToString(), "multipart/mixed; boundary=" + limite);
        }

        static (int, string) AtenderParteDoLote(string linhaDaRequisicao, string corpo)
        {
            // Only permission creation parts are served in a batch; any other call in a part gets
            // 400, whereas Drive batches take any call.
            var m = Regex.Match(linhaDaRequisicao, @"^POST \S*?/drive/v3/files/([^/?\s]+)/permissions");
            if (!m.Success)
                return (400, JsonConvert.SerializeObject(new { error = new { code = 400, message = "Unsupported batch part: " + linhaDaRequisicao } }));
            if (!Arquivos.TryGetValue(Uri.UnescapeDataString(m.Groups[1].Value), out var a))
                return (404, JsonConvert.SerializeObject(new { error = new { code = 404, message = "File not found." } }));
            var permissao = JObject.Parse(corpo);
            if ((string)permissao["type"] == null || (string)permissao["role"] == null)
                return (400, JsonConvert.SerializeObject(new { error = new { code = 400, message = "The permission type and role are required." } }));
            permissao["id"] = (string)permissao["type"] == "anyone" ? "anyoneWithLink" : NovoId();
            a.Permissoes.Add(permissao);
            a.Compartilhado = true;
            return (200, JsonConvert.SerializeObject(new { id = (string)permissao["id"] }));
        }
    }
}
