// Stand-in for the installer downloads of the update server on port 9810 (not the real files): each
// address /api/aplicativosjr/url names is answered with a small package built on request from
// aplicativos.json: a zip holding the files its "arquivos" lists, with "{versao}" replaced by the
// program's latest version ("{assembly}" makes an empty .NET assembly of that version), or, with
// no "arquivos", a short text standing in for the setup program. Also /api/v1/empresa, the
// address JRSincronizador's Testar calls on the GSNAPI.
using Newtonsoft.Json.Linq;
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;
using System.Text;

namespace Servidores.JR
{
    public static class Instaladores
    {
        [Rota("JR", "GET", "/api/v1/empresa")]
        public static void Empresa(Contexto c) => c.ResponderJson(ServidorJR.Dados["empresa"]);

        [Rota("JR", "GET", "/arquivos/*")]
        public static void Arquivo(Contexto c)
        {
            var dados = ServidorJR.Dados;
            var nomeDoArquivo = Uri.UnescapeDataString(c.Caminho.Substring("/arquivos/".Length));
            var instalador = dados["instaladores"].FirstOrDefault(i => string.Equals((string)i["arquivo"], nomeDoArquivo, StringComparison.OrdinalIgnoreCase));
            if (instalador == null)
            {
                c.Responder("{\"erro\":\"arquivo desconhecido\"}", "application/json", 404);
                return;
            }
            var programa = dados["aplicativos"].FirstOrDefault(a => (string)a["Nome"] == (string)(instalador["programa"] ?? instalador["nome"]));
            var versao = (string)programa?["UltimaVersao"] ?? "1.0.0";
            var arquivos = instalador["arquivos"] as JObject;
            if (arquivos == null)
            {
                c.ResponderArquivo(Encoding.UTF8.GetBytes($"{instalador["nome"]} {versao}\r\n"));
                return;
            }
            using (var memoria = new MemoryStream())
            {
                using (var zip = new ZipArchive(memoria, ZipArchiveMode.Create, true))
                    foreach (var arquivo in arquivos.Properties())
                    {
                        var conteudo = (string)arquivo.Value == "{assembly}"
                            ? CriarAssembly(Path.GetFileNameWithoutExtension(arquivo.Name), versao)
                            : Encoding.UTF8.GetBytes(((string)arquivo.Value).Replace("{versao}", versao));
                        using (var entrada = zip.CreateEntry(arquivo.Name).Open())
                            entrada.Write(conteudo, 0, conteudo.Length);
                    }
                c.ResponderArquivo(memoria.ToArray(), "application/zip");
            }
        }

        /// <summary>
        /// An assembly with no types whose version is the given one (read back with AssemblyName.GetAssemblyName).
        /// </summary>
        private static byte[] CriarAssembly(string nome, string versao)
        {
            var pasta = Path.Combine(Path.GetTempPath(), "instaladores-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(pasta);
            try
            {
                var nomeAssembly = new AssemblyName(nome) { Version = new Version(versao) };
                var construtor = AppDomain.CurrentDomain.DefineDynamicAssembly(nomeAssembly, AssemblyBuilderAccess.Save, pasta);
                construtor.DefineDynamicModule(nome, nome + ".dll");
                construtor.Save(nome + ".dll");
                return File.ReadAllBytes(Path.Combine(pasta, nome + ".dll"));
            }
            finally
            {
                Directory.Delete(pasta, true);
            }
        }
    }
}
