/*
 * Prepares what the WebServiceNFe tests need: a self-signed certificate made with openssl and
 * installed for Mono, a fresh company row in the ODBC source RALTERO, and authorized NF-e posted
 * to the service at SEFAZ_URL. The static initializer builds the certificate once per run. Each
 * Ambiente instance then wipes the empresa and manifest tables, inserts a company with a random
 * CNPJ bound to the certificate thumbprint, and opens a Banco on the same connection. Consultar,
 * Executar and Valor share one helper that opens a connection per call and binds positional
 * parameters.
 */
using System;
using System.Data;
using System.Data.Odbc;
using System.Diagnostics;
using System.Linq;
using System.IO;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using WebServiceNFe.Repositorio;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace WebServiceNFe.Tests
{
    /// <summary>
    /// Certificado de teste (openssl, posto em CurrentUser\My do Mono e tido como confiável, como o programa o procura),
    /// uma empresa nova por teste no banco RALTERO (ODBCINI) e NF-e entregues ao substituto da SEFAZ (SEFAZ_URL).
    /// </summary>
    public class Ambiente
    {
        public const string Conexao = "DSN=RALTERO";
        public static readonly X509Certificate2 Certificado = CriarCertificado();
        /// <summary>
        /// Random's instance methods are not meant for concurrent calls, so Digitos locks on this
        /// instance.
        /// </summary>
        private static readonly Random _sorteio = new Random();

        public string Cnpj { get; private set; }
        public Banco Banco { get; private set; }

        /// <summary>
        /// The folder of the assembly holding nfeDownloadNF; Log reads DownloadXML/Erros.log from
        /// there.
        /// </summary>
        public static string Pasta => Path.GetDirectoryName(typeof(nfeDownloadNF).Assembly.Location);

        private static X509Certificate2 CriarCertificado()
        {
            var pasta = Path.Combine(Path.GetTempPath(), "cert016_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(pasta);
            // Makes a 2048-bit RSA key with no passphrase and a 30-day self-signed certificate,
            // whose key usage allows both signing and certificate signing.
            Rodar(pasta, "req -x509 -newkey rsa:2048 -nodes -days 30 -keyout k.pem -out c.pem -subj /CN=EMPRESA-TESTE-016 -addext keyUsage=critical,digitalSignature,keyCertSign");
            // Packs the key and certificate into c.pfx with password 016, using SHA1 and 3DES for
            // the key, the certificate and the MAC.
            Rodar(pasta, "pkcs12 -export -inkey k.pem -in c.pem -out c.pfx -passout pass:016 -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1");
            // PersistKeySet and UserKeySet keep the private key with the user's store entry;
            // Exportable lets it be read back out.
            var certificado = new X509Certificate2(Path.Combine(pasta, "c.pfx"), "016", X509KeyStorageFlags.Exportable | X509KeyStorageFlags.PersistKeySet | X509KeyStorageFlags.UserKeySet);
            var store = new X509Store("MY", StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadWrite);
            store.Add(certificado);
            store.Close();
            // The picker opens "MY", the WCF clients StoreName.My: one store on Windows, two folders in Mono, which
            // MONO_IOMAP takes as one when writing; sh puts the certificate file in "My" as well.
            var certs = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".config", ".mono", "certs");
            // Finds the file Mono wrote for this certificate by comparing its bytes with RawData,
            // and copies only that file into My.
            foreach (var arquivo in Directory.GetFiles(Path.Combine(certs, "MY")))
                if (File.ReadAllBytes(arquivo).SequenceEqual(certificado.RawData))
                    Process.Start("sh", $"-c \"mkdir -p '{certs}/My' && cp '{arquivo}' '{certs}/My/'\"").WaitForExit();
            // Trusted root for Mono's chain check (find with validOnly): its hashed trust folder.
            var confianca = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".config", ".mono", "new-certs", "Trust");
            Directory.CreateDirectory(confianca);
            // The output of openssl x509 -hash plus ".0" names the file, as a hashed trust folder
            // expects; passing true overwrites any file already there under that name.
            File.Copy(Path.Combine(pasta, "c.pem"), Path.Combine(confianca, Rodar(pasta, "x509 -hash -noout -in c.pem").Trim() + ".0"), true);
            return certificado;
        }

        private static string Rodar(string pasta, string argumentos)
        {
            var p = Process.Start(new ProcessStartInfo("openssl", argumentos) { WorkingDirectory = pasta, UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true });
            // Standard output is read asynchronously while standard error is read to the end, so
            // neither pipe can fill up and stall openssl.
            var saida = p.StandardOutput.ReadToEndAsync();
            var erro = p.StandardError.ReadToEnd();
            p.WaitForExit();
            // A failing openssl step throws with its error text, which stops the static
            // initializer and every test that uses Certificado.
            if (p.ExitCode != 0) throw new Exception("openssl " + argumentos + ": " + erro);
            return saida.Result;
        }

        /// <summary>Empresa nova (CNPJ sorteado, certificado gravado) e manifestos vazios.</summary>
        public Ambiente()
        {
            // Digitos never draws 0 first, so the CNPJ always has 14 digits.
            Cnpj = Digitos(14);
            // Splits the digits 2.3.3/4-2; for example, 12345678000190 becomes 12.345.678/0001-90.
            var cnpjFormatado = $"{Cnpj.Substring(0, 2)}.{Cnpj.Substring(2, 3)}.{Cnpj.Substring(5, 3)}/{Cnpj.Substring(8, 4)}-{Cnpj.Substring(12)}";
            // Deletes every company and manifest, not just this test's. That works only because
            // tests run one at a time.
            Executar("DELETE FROM empresa");
            Executar("DELETE FROM manifestonfe");
            Executar("DELETE FROM manifestonfe_nsu");
            // NomeCertificado receives the thumbprint, which ties the row to the certificate
            // created above.
            Executar("INSERT INTO empresa (CNPJ_CPF, IE_RG, NomeCertificado, razaosocial, fantasia, cidade) VALUES (?, '123.456.789', ?, 'EMPRESA TESTE', 'TESTE', 'CIDADE')", cnpjFormatado, Certificado.Thumbprint);
            Banco = new Banco(Conexao);
        }

        public static string Digitos(int n)
        {
            var sb = new StringBuilder();
            // When i is 0 the draw runs from 1 to 9, and later digits from 0 to 9, since Next's
            // upper bound is exclusive.
            lock (_sorteio) for (int i = 0; i < n; i++) sb.Append(_sorteio.Next(i == 0 ? 1 : 0, 10));
            return sb.ToString();
        }

        public static DataTable Consultar(string sql, params object[] parametros)
        {
            using (var conexao = new OdbcConnection(Conexao))
            {
                conexao.Open();
                var comando = new OdbcCommand(sql, conexao);
                // ODBC binds by position, so @p0, @p1 and so on only need to be distinct; the ?
                // marks take the values in order.
                foreach (var p in parametros) comando.Parameters.AddWithValue("@p" + comando.Parameters.Count, p);
                var tabela = new DataTable();
                // Load reads the reader to the end before the connection is disposed.
                tabela.Load(comando.ExecuteReader());
                return tabela;
            }
        }

        /// <summary>
        /// Runs statements through the same helper and discards the resulting table.
        /// </summary>
        public static void Executar(string sql, params object[] parametros) => Consultar(sql, parametros);

        /// <summary>
        /// Returns the first column of the first row; an empty result throws at Rows[0].
        /// </summary>
        public static object Valor(string sql, params object[] parametros) => Consultar(sql, parametros).Rows[0][0];

        /// <summary>Entrega ao substituto da SEFAZ uma NF-e autorizada para esta empresa e devolve a chave.</summary>
        public string NovaNFe(string valor = "150.75")
        {
            var emitente = Digitos(14);
            // Built as 35, yyMM, a 14-digit emitter, 55001, nine digits, 1, eight digits and 0,
            // giving 2+4+14+5+9+1+8+1 = 44 characters.
            var chave = "35" + DateTime.Now.ToString("yyMM") + emitente + "55001" + Digitos(9) + "1" + Digitos(8) + "0";
            // zzz writes the offset with a colon, such as -03:00.
            var agora = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz");
            Entregar($"<nfeProc xmlns=\"http://www.portalfiscal.inf.br/nfe\" versao=\"4.00\"><NFe><infNFe Id=\"NFe{chave}\" versao=\"4.00\">"
                + $"<ide><cUF>35</cUF><tpNF>1</tpNF><dhEmi>{agora}</dhEmi></ide><emit><CNPJ>{emitente}</CNPJ><xNome>FORNECEDOR {emitente}</xNome><IE>111222333</IE></emit>"
                + $"<dest><CNPJ>{Cnpj}</CNPJ><xNome>EMPRESA TESTE</xNome></dest><total><ICMSTot><vNF>{valor}</vNF></ICMSTot></total></infNFe></NFe>"
                + $"<protNFe versao=\"4.00\"><infProt><chNFe>{chave}</chNFe><dhRecbto>{agora}</dhRecbto><nProt>135{Digitos(12)}</nProt><digVal>AAAA</digVal><cStat>100</cStat></infProt></protNFe></nfeProc>");
            return chave;
        }

        public static void Entregar(string xml)
        {
            // An unset variable stops the test with a clear message before any request is made.
            var url = Environment.GetEnvironmentVariable("SEFAZ_URL") ?? throw new InvalidOperationException("SEFAZ_URL não definido");
            using (var http = new HttpClient())
                http.PostAsync(url.TrimEnd('/') + "/documentos", new StringContent(xml, Encoding.UTF8, "text/xml")).Result.EnsureSuccessStatusCode();
        }

        /// <summary>
        /// Empty when no error log was written.
        /// </summary>
        public static string Log => File.Exists(Path.Combine(Pasta, "DownloadXML", "Erros.log")) ? File.ReadAllText(Path.Combine(Pasta, "DownloadXML", "Erros.log")) : "";
    }
}
