// Stand-in for the SEFAZ web services (not the real ones): helpers shared by the SEFAZ handlers of this
// folder: the signature check, protocol numbers, the store of the fiscal documents (NF-e and events) the
// stand-in holds (fed by data files in $SEFAZ_DADOS, by POST /documentos and by the authorizations and
// events it accepts), and the dispatch of the NF-e 4.00 operations whose SOAP body is nfeDadosMsg.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;

namespace Servidores.Sefaz
{
    /// <summary>A message inside nfeDadosMsg, by the local name of its root element (envEvento, enviNFe...).</summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public class MensagemAttribute : Attribute
    {
        public string Nome;
        /// <summary>For envEvento: the event types (tpEvento, space-separated) this handler takes; unset, the rest.</summary>
        public string Eventos;
        public MensagemAttribute(string nome) { Nome = nome; }
    }

    /// <summary>A document the stand-in holds for one interested CNPJ/CPF, numbered by that party's NSU.</summary>
    public class Documento
    {
        public long NSU;
        public string Interessado, Chave, Schema, Xml;

        /// <summary>The docZip of the distribution: the XML gzipped, in base64.</summary>
        public string DocZip()
        {
            using (var ms = new MemoryStream())
            {
                using (var gz = new GZipStream(ms, CompressionMode.Compress))
                {
                    var bytes = Encoding.UTF8.GetBytes(Xml);
                    gz.Write(bytes, 0, bytes.Length);
                }
                return $"<docZip NSU=\"{NSU:000000000000000}\" schema=\"{Schema}\">{Convert.ToBase64String(ms.ToArray())}</docZip>";
            }
        }
    }

    public static class Comum
    {
        public const string NsNFe = "http://www.portalfiscal.inf.br/nfe";

        /// <summary>Authorized NF-e (nfeProc) by key.</summary>
        public static readonly Dictionary<string, XmlDocument> Notas = new Dictionary<string, XmlDocument>();
        /// <summary>Registered events (procEventoNFe) by key.</summary>
        public static readonly Dictionary<string, List<XmlDocument>> Eventos = new Dictionary<string, List<XmlDocument>>();
        /// <summary>Documents for distribution, in NSU order per interested party.</summary>
        public static readonly List<Documento> Documentos = new List<Documento>();

        static Comum()
        {
            var pasta = Environment.GetEnvironmentVariable("SEFAZ_DADOS");
            if (!string.IsNullOrEmpty(pasta) && Directory.Exists(pasta))
                foreach (var arquivo in Directory.GetFiles(pasta, "*.xml").OrderBy(a => a))
                    Receber(File.ReadAllText(arquivo));
        }

        public static string Valor(XmlNode no, string nome)
        {
            var e = no is XmlDocument d ? d.DocumentElement : (XmlElement)no;
            var nos = e.GetElementsByTagName(nome, NsNFe);
            return nos.Count > 0 ? nos[0].InnerText : null;
        }

        /// <summary>Takes an nfeProc or a procEventoNFe (a data file, POST /documentos, an authorization).</summary>
        public static void Receber(string xml)
        {
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.LoadXml(xml);
            if (doc.DocumentElement.LocalName == "nfeProc") AdicionarNFe(doc);
            else if (doc.DocumentElement.LocalName == "procEventoNFe") AdicionarEvento(doc);
            else throw new ArgumentException("documento não reconhecido: " + doc.DocumentElement.LocalName);
        }

        /// <summary>Keeps an authorized NF-e and gives its summary (resNFe) to the recipient.</summary>
        public static void AdicionarNFe(XmlDocument nfeProc)
        {
            var chave = Valor(nfeProc, "chNFe");
            Notas[chave] = nfeProc;
            var emit = (XmlElement)nfeProc.GetElementsByTagName("emit", NsNFe)[0];
            var dest = (XmlElement)nfeProc.GetElementsByTagName("dest", NsNFe)[0];
            var interessado = dest == null ? null : Valor(dest, "CNPJ") ?? Valor(dest, "CPF");
            if (interessado == null) return;
            var res = new StringBuilder($"<resNFe xmlns=\"{NsNFe}\" versao=\"1.01\"><chNFe>{chave}</chNFe>");
            res.Append(Valor(emit, "CNPJ") != null ? $"<CNPJ>{Valor(emit, "CNPJ")}</CNPJ>" : $"<CPF>{Valor(emit, "CPF")}</CPF>");
            res.Append($"<xNome>{Escapar(Valor(emit, "xNome"))}</xNome><IE>{Valor(emit, "IE")}</IE><dhEmi>{Valor(nfeProc, "dhEmi")}</dhEmi>");
            res.Append($"<tpNF>{Valor(nfeProc, "tpNF")}</tpNF><vNF>{Valor(nfeProc, "vNF")}</vNF><digVal>{Valor(nfeProc, "digVal")}</digVal>");
            res.Append($"<dhRecbto>{Valor(nfeProc, "dhRecbto")}</dhRecbto><nProt>{Valor(nfeProc, "nProt")}</nProt><cSitNFe>1</cSitNFe></resNFe>");
            Distribuir(interessado, chave, "resNFe_v1.01.xsd", res.ToString());
        }

        /// <summary>Keeps a registered event and gives it to its author and to the NF-e's recipient.</summary>
        public static void AdicionarEvento(XmlDocument procEvento)
        {
            var chave = Valor(procEvento, "chNFe");
            if (!Eventos.TryGetValue(chave, out var lista)) Eventos[chave] = lista = new List<XmlDocument>();
            lista.Add(procEvento);
            var autor = Valor(procEvento, "CNPJ") ?? Valor(procEvento, "CPF");
            var interessados = new List<string> { autor };
            if (Notas.TryGetValue(chave, out var nota))
            {
                var dest = (XmlElement)nota.GetElementsByTagName("dest", NsNFe)[0];
                if (dest != null) interessados.Add(Valor(dest, "CNPJ") ?? Valor(dest, "CPF"));
            }
            foreach (var i in interessados.Where(i => i != null).Distinct())
                Distribuir(i, chave, "procEventoNFe_v1.00.xsd", procEvento.OuterXml);
        }

        /// <summary>The retEvento's CNPJDest (or CPFDest) when the NF-e is held and has a recipient.</summary>
        public static string Destinatario(string chave)
        {
            var dest = Notas.TryGetValue(chave ?? "", out var nota) ? (XmlElement)nota.GetElementsByTagName("dest", NsNFe)[0] : null;
            if (dest == null) return "";
            return Valor(dest, "CNPJ") != null ? $"<CNPJDest>{Valor(dest, "CNPJ")}</CNPJDest>" : Valor(dest, "CPF") != null ? $"<CPFDest>{Valor(dest, "CPF")}</CPFDest>" : "";
        }

        public static Documento Distribuir(string interessado, string chave, string schema, string xml)
        {
            var nsu = Documentos.Where(d => d.Interessado == interessado).Select(d => d.NSU).DefaultIfEmpty(0).Max() + 1;
            var documento = new Documento { NSU = nsu, Interessado = interessado, Chave = chave, Schema = schema, Xml = xml };
            Documentos.Add(documento);
            return documento;
        }

        public static string Escapar(string texto) => System.Security.SecurityElement.Escape(texto ?? "");

        /// <summary>
        /// Checks the enveloped XML-DSig signature inside the element against the certificate in its KeyInfo
        /// and that the reference points at an element of it. Returns that certificate, or null.
        /// </summary>
        public static X509Certificate2 ConferirAssinatura(XmlElement assinado)
        {
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.LoadXml(assinado.OuterXml);
            var assinatura = doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl);
            if (assinatura.Count == 0) return null;
            try
            {
                var signed = new SignedXml(doc);
                signed.LoadXml((XmlElement)assinatura[0]);
                var uri = signed.SignedInfo.References.OfType<Reference>().Select(r => r.Uri).FirstOrDefault() ?? "";
                if (uri.Length < 2 || doc.SelectSingleNode($"//*[@Id='{uri.Substring(1)}']") == null) return null;
                var certificado = signed.KeyInfo.OfType<KeyInfoX509Data>().SelectMany(d => d.Certificates.Cast<X509Certificate2>()).FirstOrDefault();
                return certificado != null && signed.CheckSignature(certificado, true) ? certificado : null;
            }
            catch (Exception) { return null; }
        }

        private static long _protocolo = (long)(DateTime.Now - new DateTime(DateTime.Now.Year, 1, 1)).TotalSeconds * 100;

        /// <summary>A 15-digit protocol number: type 1, the authority's code (2 digits), year (2), sequence (10).</summary>
        public static string NovoProtocolo(string cOrgao) => "1" + cOrgao.PadLeft(2, '0') + DateTime.Now.ToString("yy") + (++_protocolo).ToString("0000000000");

        public static string Agora() => DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz");

        /// <summary>Feeds the store with an nfeProc or a procEventoNFe in the body.</summary>
        [Rota("SEFAZ", "POST", "/documentos")]
        public static void ReceberDocumento(Contexto c)
        {
            Receber(c.Corpo);
            c.Responder("{\"recebido\":true}");
        }

        private static List<(MensagemAttribute a, MethodInfo m)> _mensagens;

        /// <summary>
        /// NF-e 4.00 services all send nfeDadosMsg as the SOAP body: the message inside it (envEvento,
        /// enviNFe...) picks the handler marked [Mensagem], called as an operation with that message.
        /// </summary>
        [Operacao("SEFAZ", "nfeDadosMsg")]
        public static string DadosMsg(Contexto c, XmlElement operacao, XmlElement header)
        {
            if (_mensagens == null)
                _mensagens = typeof(Comum).Assembly.GetTypes().SelectMany(t => t.GetMethods(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic))
                    .SelectMany(m => m.GetCustomAttributes<MensagemAttribute>().Select(a => (a, m))).ToList();
            var mensagem = operacao.ChildNodes.OfType<XmlElement>().FirstOrDefault();
            var tpEvento = mensagem == null ? null : Valor(mensagem, "tpEvento");
            var metodo = _mensagens.Where(x => x.a.Nome == mensagem?.LocalName)
                .OrderBy(x => x.a.Eventos == null).FirstOrDefault(x => x.a.Eventos == null || x.a.Eventos.Split(' ').Contains(tpEvento)).m;
            if (metodo == null)
                throw new InvalidOperationException("mensagem desconhecida: " + mensagem?.LocalName);
            return (string)metodo.Invoke(null, new object[] { c, mensagem, header });
        }
    }
}
