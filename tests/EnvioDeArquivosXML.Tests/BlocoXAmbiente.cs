using System;
using System.Data.Odbc;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using EnvioDeArquivosXML.Base;
using Xunit;

namespace EnvioDeArquivosXML.Tests
{
    /// <summary>
    /// Test certificate of the company (made with openssl, kept in Mono's CurrentUser\My store), a
    /// working folder, and the rows each test writes to the ECF and RALTERO databases (ODBCINI,
    /// SEFAZ_URL and JRSERVIDOR_URL come from scripts/test.sh).
    /// </summary>
    public class BlocoXAmbiente
    {
        public const string NomeCertificado = "EMPRESA TESTE BLOCO X";
        public readonly X509Certificate2 Certificado = CertificadoDeTeste();
        public readonly string Pasta = Path.Combine(Path.GetTempPath(), "blocox_" + Guid.NewGuid().ToString("N"));
        private readonly Random _aleatorio = new Random();

        private static X509Certificate2 CertificadoDeTeste()
        {
            var certificado = DoRepositorio();
            if (certificado != null) return certificado;

            var pasta = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "cert_" + Guid.NewGuid().ToString("N"))).FullName;
            Rodar(pasta, "openssl", "req -x509 -newkey rsa:2048 -nodes -keyout chave.pem -out cert.pem -days 30 -subj \"/CN=" + NomeCertificado + ":11222333000181\"");
            Rodar(pasta, "openssl", "pkcs12 -export -out cert.pfx -inkey chave.pem -in cert.pem -passout pass:teste -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1");
            // Under Mono a store certificate has its private key only when certmgr imported the pfx
            // (run without MONO_IOMAP, which would send it to a store folder of another spelling).
            Rodar(pasta, "certmgr", "-add -c -p teste My cert.pfx");
            Directory.Delete(pasta, true);
            certificado = DoRepositorio();
            Assert.True(certificado != null, "certificado de teste fora do repositório CurrentUser\\My");
            return certificado;
        }

        private static X509Certificate2 DoRepositorio()
        {
            var repositorio = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            repositorio.Open(OpenFlags.ReadOnly);
            try
            {
                return repositorio.Certificates.Find(X509FindType.FindBySubjectName, NomeCertificado, false).Cast<X509Certificate2>()
                    .FirstOrDefault(c => c.HasPrivateKey && c.NotBefore < DateTime.Now && c.NotAfter > DateTime.Now.AddDays(1));
            }
            finally { repositorio.Close(); }
        }

        public static void Rodar(string pasta, string programa, string argumentos)
        {
            var inicio = new ProcessStartInfo(programa, argumentos) { WorkingDirectory = pasta, UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true };
            inicio.EnvironmentVariables.Remove("MONO_IOMAP");
            var processo = Process.Start(inicio);
            var erro = processo.StandardError.ReadToEnd() + processo.StandardOutput.ReadToEnd();
            processo.WaitForExit();
            Assert.True(processo.ExitCode == 0, erro);
        }

        public string Numero(int digitos) => string.Concat(Enumerable.Range(0, digitos).Select(_ => _aleatorio.Next(10)));

        /// <summary>The one company of both databases, with a new IE and the test certificate's serial.</summary>
        public string Empresa(string ie = null)
        {
            ie = ie ?? "25" + Numero(7);
            Sql("ECF", "DELETE FROM configgeral");
            Sql("ECF", "INSERT INTO configgeral (IE_RG, NomeCertificado, BlocoX_Inicio) VALUES (?, ?, ?)", ie, Certificado.SerialNumber, DateTime.Today.AddMonths(-1));
            Sql("RALTERO", "DELETE FROM empresa");
            Sql("RALTERO", "INSERT INTO empresa (CNPJ_CPF, IE_RG, NomeCertificado) VALUES (?, ?, ?)", "11.222.333/0001-81", ie, Certificado.SerialNumber);
            return ie;
        }

        public void SemEmpresa()
        {
            Sql("ECF", "DELETE FROM configgeral");
            Sql("RALTERO", "DELETE FROM empresa");
        }

        /// <summary>A day of sales: Reg02 (CRZ) with one Reg03 totalizer and one Reg05 item of 30,00.</summary>
        public string ReducaoZ(int crz, DateTime data)
        {
            var serie = "BE" + Numero(10);
            Sql("ECF", "INSERT INTO reg02 (SerieImpressora, CRZ, COO, CRO, DataMov, DataEmissao, HoraEmissao, VendaBrutaDiaria, COOIni, COOFin, GTAtual) VALUES (?, ?, 100, 1, ?, ?, '22:10:00', 30.00, 90, 100, 1000.00)",
                serie, crz, data, data);
            Sql("ECF", "INSERT INTO reg03 (SerieImpressora, DataMov, CRZ, TotalizadorParcial, ValorAcumulado) VALUES (?, ?, ?, '01T1700', 30.00)", serie, data, crz);
            Sql("ECF", "INSERT INTO reg05 (SerieImpressora, DataMov, COO, NumeroItem, CodigoProd, Descricao, Quantidade, Unidade, ValorUnitario, ValorTotalLiquido, Tx_ICMS, ClassFiscal) VALUES (?, ?, 95, 1, '7891000100103', 'ARROZ TIPO 1', 2, 'UN', 15, 30.00, '01T1700', '10063021')",
                serie, data);
            return serie;
        }

        public static void Sql(string dsn, string sql, params object[] valores)
        {
            using (var conexao = new OdbcConnection("DSN=" + dsn))
            {
                conexao.Open();
                var comando = new OdbcCommand(sql, conexao);
                foreach (var valor in valores) comando.Parameters.AddWithValue("?", valor);
                comando.ExecuteNonQuery();
            }
        }

        public static object Valor(string dsn, string sql, params object[] valores)
        {
            using (var conexao = new OdbcConnection("DSN=" + dsn))
            {
                conexao.Open();
                var comando = new OdbcCommand(sql, conexao);
                foreach (var valor in valores) comando.Parameters.AddWithValue("?", valor);
                return comando.ExecuteScalar();
            }
        }
    }

    /// <summary>
    /// The transmission of a Redução Z saved "to be sent in loco" (the signed XML of Reg02.Saida), and
    /// the consult of a receipt, through the base class's own web-service calls.
    /// </summary>
    public class TransmissaoInLoco : EnvioArquivos
    {
        public TransmissaoInLoco(string pasta) : base(pasta) { }

        public string Enviar(string xmlAssinado)
        {
            ArquivoXML.LoadXml(xmlAssinado);
            Assert.True(EnviarArquivo("reducaoz.xsd"), _Erro);
            return Retorno.Protocolo;
        }

        public int Situacao(string recibo)
        {
            _registrosEmpresa = new BancoDeDados.RALTERO_Banco().Empresa_SelecaoRegistro("").First();
            Assert.True(ConsultarArquivo(recibo), _Erro);
            return Retorno.SituacaoProcessamentoCodigo;
        }
    }
}
