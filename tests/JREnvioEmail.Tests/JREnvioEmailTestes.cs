/*
 * Exercises the e-mail program end to end. The company row in the ODBC database supplies the
 * sender settings. Messages go either by SMTP to a local netDumbster server or through the Gmail
 * API, and Drive uploads go to the HTTP server at DRIVE_URL. xUnit builds a new class instance for
 * each test, so the SMTP server, the service and the temporary folder are fresh each time and are
 * released in Dispose. Tests seed the database with Executar and GravarEmpresa, call the service,
 * MotorMainWindow or App.Main with a JSON parameter file, then inspect what the servers received.
 */
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using EnvioEmailAPIGmail.Servico;
using Google.Apis.Auth.OAuth2.Responses;
using Google.Apis.Json;
using JREnvioEmail;
using JREnvioEmail.Dominio.Entidades;
using JREnvioEmail.Servico;
using JREnvioEmail.Subdominio.Gmail;
using netDumbster.smtp;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using UtilTratarErros.Dominio.Entidades;
using Xunit;

namespace JREnvioEmail.Tests
{
    /// <summary>
    /// Jobs of 010 on the private MariaDB (DSN=RALTERO), a netDumbster SMTP server and the Drive and Gmail stand-in (DRIVE_URL).
    /// </summary>
    public class JREnvioEmailTestes : IDisposable
    {
        /// <summary>
        /// Installed-app client JSON used as the system credential; tests pair it with the token
        /// from TokenDaConta whenever they build a Gmail account.
        /// </summary>
        const string CredencialDoSistema = "{\"installed\":{\"client_id\":\"jr-envio-email.apps\",\"client_secret\":\"segredo\",\"redirect_uris\":[\"http://localhost\"]}}";

        /// <summary>
        /// Starts on a port the server picks; GravarEmpresa writes that port into the company row
        /// so the service sends here.
        /// </summary>
        private readonly SimpleSmtpServer _smtp = SimpleSmtpServer.Start();
        /// <summary>
        /// Built through App.CriarServico(null), the same factory whose schema step the first test
        /// checks.
        /// </summary>
        private readonly JREnvioEmailServico _servico = App.CriarServico(null);
        /// <summary>
        /// The name is unique per test instance, so attachment files from different tests never
        /// collide.
        /// </summary>
        private readonly string _pasta = Path.Combine(Path.GetTempPath(), "jrenvioemail-" + Guid.NewGuid().ToString("N"));

        public JREnvioEmailTestes() => Directory.CreateDirectory(_pasta);

        /// <summary>
        /// Stops the SMTP server and deletes the folder together with every file the test wrote
        /// into it.
        /// </summary>
        public void Dispose()
        {
            _smtp.Dispose();
            Directory.Delete(_pasta, true);
        }

        /// <summary>
        /// Runs one statement on the DSN database. ODBC parameters are positional, so each value
        /// fills the next ? in order and the shared name p does not matter; with no values the SQL
        /// runs as it is.
        /// </summary>
        static void Executar(string sql, params object[] valores)
        {
            using (var conexao = new OdbcConnection("DSN=RALTERO"))
            using (var comando = new OdbcCommand(sql, conexao))
            {
                foreach (var valor in valores)
                    comando.Parameters.AddWithValue("p", valor);
                conexao.Open();
                comando.ExecuteNonQuery();
            }
        }

        // No refresh token: a refused token is not taken to the real sign-in server.
        static string TokenDaConta(string token = "token-de-teste") => NewtonsoftJsonSerializer.Instance.Serialize(new TokenResponse
        {
            AccessToken = token, TokenType = "Bearer", ExpiresInSeconds = 3600, IssuedUtc = DateTime.UtcNow
        });

        /// <summary>
        /// Reads every message the Gmail endpoint at DRIVE_URL holds; TrimEnd avoids a double slash
        /// when the variable ends in one. Messages from earlier runs remain there, so callers
        /// filter by a unique recipient.
        /// </summary>
        static JArray MensagensDoGmail()
        {
            using (var cliente = new HttpClient())
                return (JArray)JObject.Parse(cliente.GetStringAsync(Environment.GetEnvironmentVariable("DRIVE_URL").TrimEnd('/') + "/gmail/v1/users/me/messages").Result)["messages"];
        }

        /// <summary>
        /// Leaves exactly one company row, so rows from earlier tests can't be read instead. SMTP
        /// host and port point at the local server, SSL is off ('F') and authentication is basic;
        /// appdata and credencial carry the Gmail token and client credential and stay empty for
        /// plain SMTP accounts.
        /// </summary>
        void GravarEmpresa(string email, string senha, string appdata = "", string credencial = "")
        {
            Executar("DELETE FROM empresa");
            Executar("INSERT INTO empresa (fantasia, email, senha, smtp, portasmtp, EmailSSL, smtpautentica, apigmail_appdata, apigmail_credencial) VALUES ('JR Teste', ?, ?, '127.0.0.1', ?, 'F', '1 - Básica', ?, ?)",
                email, senha, _smtp.Configuration.Port.ToString(), appdata, credencial);
        }

        /// <summary>
        /// Writes the file into this test's folder and returns the full path, which is what
        /// attachment lists take.
        /// </summary>
        string CriarArquivo(string nome, string conteudo)
        {
            var caminho = Path.Combine(_pasta, nome);
            File.WriteAllText(caminho, conteudo);
            return caminho;
        }

        /// <summary>
        /// Builds a Drive client the way a Google account gets one: a Gmail configuration with no
        /// password, the test token and the system credential, whose credential object feeds
        /// DriverGmailServico.
        /// </summary>
        DriverGmailServico CriarDriverDaConta() =>
            new DriverGmailServico(new GmailServico(new EmailConfiguracao(new EnderecoEmail("loja@gmail.com"), "", "smtp.gmail.com", "587", true, "", TokenDaConta(), CredencialDoSistema)).ObterCredencial());

        [Fact]
        public void Inicio_AcrescentaAColunaDaCredencialAoBancoQueNaoATem()
        {
            Executar("CREATE TABLE IF NOT EXISTS ecf.empresa (apigmail_credencial VARCHAR(10))");
            // Drops the column from the DSN's empresa table; the SELECT at the end throws unless
            // CriarServico put it back.
            Executar("ALTER TABLE empresa DROP COLUMN apigmail_credencial");
            // The finally drops the ecf table even when CriarServico throws.
            try { App.CriarServico(null); }
            finally { Executar("DROP TABLE ecf.empresa"); }

            Executar("SELECT apigmail_credencial FROM empresa");
        }

        [Fact]
        public void Login_UsuariosPorNomeSenhaSemCaixaEAcessoNaPosicao40()
        {
            Executar("DELETE FROM usuarios");
            // With no rows the user list comes back empty rather than failing.
            Assert.Empty(_servico.ObterUsuarios());

            // Each permission string has 40 characters and only the 40th decides access: ZECA
            // ('0'×39 + '1') has it and ANA ('1'×39 + '0') does not.
            Executar("INSERT INTO usuarios (usuario, senha, permissao) VALUES (?, ?, ?), (?, ?, ?)",
                "ZECA", "abc", new string('0', 39) + "1", "ANA", "xyz", new string('1', 39) + "0");
            var usuarios = _servico.ObterUsuarios();

            // Users come back sorted by name, so ANA is at index 0 although it was inserted
            // second.
            Assert.Equal(new[] { "ANA", "ZECA" }, usuarios.Select(u => u.Nome));
            // The password check ignores case: 'ABC' matches the stored 'abc', while 'abd' does
            // not.
            Assert.True(usuarios[1].ValidarSenha("ABC"));
            Assert.False(usuarios[1].ValidarSenha("abd"));
            Assert.True(usuarios[1].PossuiAcesso());
            Assert.False(usuarios[0].PossuiAcesso());
        }

        [Fact]
        public void Configuracoes_LidasESalvasComServidorDoProvedorEAspasNaSenha()
        {
            GravarEmpresa("contato@empresa.example", "s1");
            var lida = _servico.ObterConfiguracaoDoEmail();
            Assert.Equal("contato@empresa.example", lida.Email.Endereco);
            Assert.Equal("JR Teste", lida.Remetente);
            Assert.False(lida.SSL);

            // The typed server is replaced by the provider's: a hotmail.com address must save
            // smtp.office365.com with SSL on. The password with a quote and a backslash must be
            // stored and read back unchanged.
            _servico.SalvarConfiguracoesDoEmail(new EmailConfiguracao(new EnderecoEmail("loja@hotmail.com"), "O'Br\\", "digitado", "587", true, "1 - Básica", "", "", lida.Remetente));
            var salva = _servico.ObterConfiguracaoDoEmail();

            Assert.Equal("loja@hotmail.com", salva.Email.Endereco);
            Assert.Equal("O'Br\\", salva.Senha);
            Assert.Equal("smtp.office365.com", salva.SMTP);
            Assert.True(salva.SSL);

            // A non-numeric port is rejected with 'Porta inválida.', and the settings saved before
            // stay in place.
            var erro = Assert.Throws<RetornoErro>(() => _servico.SalvarConfiguracoesDoEmail(
                new EmailConfiguracao(new EnderecoEmail("a@empresa.example"), "x", "smtp.empresa.example", "abc", false, "", "", "")));
            Assert.Equal("Porta inválida.", erro.Message);
            Assert.Equal("loja@hotmail.com", _servico.ObterConfiguracaoDoEmail().Email.Endereco);
        }

        [Fact]
        public void TesteDeEmailPorSMTP_ChegaAoServidorEDestinatarioInvalidoEhRecusado()
        {
            GravarEmpresa("contato@empresa.example", "s1");
            var motor = new MotorMainWindow(_servico);

            // Sends with the settings read from the company row; the message must arrive with
            // subject 'Teste' and the configured sender.
            motor.TestarEmail(motor.ObterConfiguracaoEmail(), "cliente@destino.example");

            var mensagem = Assert.Single(_smtp.ReceivedEmail);
            Assert.Equal("Teste", mensagem.Subject);
            Assert.Equal("contato@empresa.example", mensagem.FromAddress.Address);
            Assert.Equal("cliente@destino.example", Assert.Single(mensagem.ToAddresses).Address);

            // An address without @ throws before sending, so the server still holds only the first
            // message.
            Assert.Throws<RetornoErro>(() => motor.TestarEmail(motor.ObterConfiguracaoEmail(), "cliente-sem-arroba"));
            Assert.Single(_smtp.ReceivedEmail);
        }

        [Fact]
        public void TesteDeEmailPeloGmail_ContaGoogleSemSenhaEnviaPelaAPIETokenRecusadoDaErro()
        {
            // A Gmail address with an empty password plus token and credential must send through
            // the API; the last assertion checks that SMTP got nothing.
            GravarEmpresa("loja@gmail.com", "", TokenDaConta(), CredencialDoSistema);
            var motor = new MotorMainWindow(_servico);
            // The unique recipient tells this run's message apart from others kept by the Gmail
            // endpoint.
            var destino = "cliente-" + Guid.NewGuid().ToString("N") + "@destino.example";

            // Two addresses separated by ';': the first becomes To and the second Cc.
            motor.TestarEmail(motor.ObterConfiguracaoEmail(), destino + "; contador@destino.example");

            var mensagem = Assert.Single(MensagensDoGmail(), m => (string)m["to"][0] == destino);
            Assert.Equal("loja@gmail.com", (string)mensagem["from"][0]);
            Assert.Equal("contador@destino.example", (string)mensagem["cc"][0]);
            Assert.Equal("Teste", (string)mensagem["subject"]);
            Assert.Equal("Teste de email", ((string)mensagem["body"]).TrimEnd());
            // After sending, the client credential read back from the database still holds the
            // token.
            Assert.Contains("token-de-teste", _servico.ObterConfiguracaoDoEmail().CredencialDoCliente);

            // A token the endpoint refuses makes TestarEmail throw with the 401 status in its
            // message; no second message is stored and nothing is sent by SMTP instead.
            GravarEmpresa("loja@gmail.com", "", TokenDaConta("token revogado"), CredencialDoSistema);
            var erro = Assert.Throws<RetornoErro>(() => motor.TestarEmail(motor.ObterConfiguracaoEmail(), destino));
            Assert.Contains("401", erro.Message);
            Assert.Single(MensagensDoGmail(), m => (string)m["to"][0] == destino);
            Assert.Empty(_smtp.ReceivedEmail);
        }

        [Fact]
        public void EnvioSilencioso_ArquivoJsonComAnexosECopia()
        {
            GravarEmpresa("contato@empresa.example", "s1");
            var parametros = Path.Combine(_pasta, "parametros.json");
            // Parameter file for silent sending: connection string, ';'-separated recipients,
            // subject, body and attachment paths; App.Main must return 0.
            File.WriteAllText(parametros, JsonConvert.SerializeObject(new
            {
                conexao = "DSN=RALTERO", destinatario = "fiscal@destino.example; contador@destino.example", titulo = "XML do mês",
                corpo = "Segue o XML.", anexos = new[] { CriarArquivo("nota.xml", "<nfe/>"), CriarArquivo("resumo.txt", "resumo") }
            }));

            Assert.Equal(0, App.Main(new[] { parametros }));

            var mensagem = Assert.Single(_smtp.ReceivedEmail);
            // As in the window test, the first recipient goes to To and the second to Cc; both
            // attachment names must appear in the raw message data.
            Assert.Equal("fiscal@destino.example", Assert.Single(mensagem.ToAddresses).Address);
            Assert.Equal("contador@destino.example", Assert.Single(mensagem.CcAddresses).Address);
            Assert.Contains("nota.xml", mensagem.Data);
            Assert.Contains("resumo.txt", mensagem.Data);
        }

        [Fact]
        public void VerificacaoDeDestinatarios_SoODestinatarioInformadoDevolveSeEhValido()
        {
            var parametros = Path.Combine(_pasta, "destinatarios.json");
            // A file with only destinatario makes App.Main check the addresses: 0 when all are
            // valid, 1 when any is not, and no message is sent in either case.
            File.WriteAllText(parametros, "{\"destinatario\":\"a@destino.example;b@destino.example\"}");
            Assert.Equal(0, App.Main(new[] { parametros }));

            File.WriteAllText(parametros, "{\"destinatario\":\"a@destino.example;b-sem-dominio\"}");
            Assert.Equal(1, App.Main(new[] { parametros }));
            Assert.Empty(_smtp.ReceivedEmail);
        }

        [Fact]
        public void AnexosNoDrive_ListaSobeSubstituiPeloNomeEExclui()
        {
            var driver = CriarDriverDaConta();
            var nome = "anexo-" + Guid.NewGuid().ToString("N") + ".txt";
            var caminho = CriarArquivo(nome, "primeiro");
            // Uploading a second time under the same name must replace the first upload: one file
            // of that name remains, with the size of the second content.
            driver.SubirArquivoDeAnexo(caminho);
            File.WriteAllText(caminho, "segundo, mais longo");
            driver.SubirArquivoDeAnexo(caminho);

            var arquivo = Assert.Single(driver.ObterListaDeArquivosNoDiretorioPrincipal(), f => f.Name == nome);
            Assert.Equal(Encoding.UTF8.GetByteCount("segundo, mais longo"), arquivo.Size);

            // Deleting through the listed file object removes it from the main folder listing.
            driver.DeletarArquivo(arquivo);
            Assert.DoesNotContain(driver.ObterListaDeArquivosNoDiretorioPrincipal(), f => f.Name == nome);
        }

        [Fact]
        public void ProgressoDoUpload_CadaAnexoDaUmLinkCompartilhadoEOProgressoChegaA100()
        {
            var driver = CriarDriverDaConta();
            var anexos = new List<string> { CriarArquivo("a-" + Guid.NewGuid().ToString("N") + ".pdf", new string('x', 5000)), CriarArquivo("b-" + Guid.NewGuid().ToString("N") + ".xml", "<x/>") };

            // Each upload returns a sharing link; once all uploads finish, Porcentagem reads 100.
            var links = anexos.Select(driver.SubirArquivoDeAnexo).ToList();

            Assert.Equal(100, driver.Porcentagem);
            var noDrive = driver.ObterListaDeArquivosNoDiretorioPrincipal().ToList();
            for (int i = 0; i < anexos.Count; i++)
            {
                var arquivo = Assert.Single(noDrive, f => f.Name == Path.GetFileName(anexos[i]));
                // The link is built from the uploaded file's Id in the drive.google.com view form,
                // and the file must be marked as shared.
                Assert.Equal("https://drive.google.com/file/d/" + arquivo.Id + "/view?usp=sharing", links[i]);
                Assert.True(arquivo.Shared);
            }
        }
    }
}
