using System;
using System.Diagnostics;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;
using Xunit;

// Mono reads the configuration file on first use without a lock, so tests that start at once can fail there.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace NFSE.Tests
{
    /// <summary>The test certificate (dados/teste.pfx), put in the current user's MY store where the code looks for it.</summary>
    public static class Teste
    {
        public static readonly X509Certificate2 Certificado = Instalar();

        private static X509Certificate2 Instalar()
        {
            string pfx = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dados", "teste.pfx");
            // Under Mono a store certificate has its private key only when certmgr imported the pfx.
            if (Type.GetType("Mono.Runtime") != null)
            {
                var info = new ProcessStartInfo("certmgr", $"-add -c -p 1234 My \"{pfx}\"") { UseShellExecute = false, RedirectStandardOutput = true };
                using (var p = Process.Start(info)) { p.StandardOutput.ReadToEnd(); p.WaitForExit(); }
            }
            var certificado = new X509Certificate2(pfx, "1234", X509KeyStorageFlags.PersistKeySet);
            var store = new X509Store("MY", StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadWrite);
            store.Add(certificado);
            store.Close();
            return certificado;
        }

        /// <summary>Writes the XML to a new file whose name holds "arqxml", as the program's inputs do.</summary>
        public static string Arquivo(string xml)
        {
            string pasta = Path.Combine(Path.GetTempPath(), "nfse-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(pasta);
            string caminho = Path.Combine(pasta, "arqxml.xml");
            File.WriteAllText(caminho, xml);
            return caminho;
        }

        /// <summary>Checks the signature held directly by the element (dono) against the test certificate.</summary>
        public static bool Confere(XmlDocument doc, XmlElement dono)
        {
            XmlElement assinatura = null;
            foreach (XmlNode n in dono.ChildNodes)
                if (n.LocalName == "Signature" && n.NamespaceURI == SignedXml.XmlDsigNamespaceUrl) assinatura = (XmlElement)n;
            if (assinatura == null) return false;
            var signed = new SignedXml(doc);
            signed.LoadXml(assinatura);
            return signed.CheckSignature(Certificado, true);
        }
    }
}
