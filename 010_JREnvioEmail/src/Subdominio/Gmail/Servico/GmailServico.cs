/*
 * Sends through the Gmail API over HTTP instead of SMTP. The account is signed in once and the
 * UserCredential is kept in _credencial for later sends. Attachments go up in a progress window
 * that returns their links, and those links are appended to the body. The message is then written
 * as MIME, encoded and posted with a client that the credential initializes.
 * VerificarConfiguracoes signs in early only when a system credential is set; otherwise the
 * sign-in, and its error, wait for EnviarEmail.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Windows;
using Google.Apis.Auth.OAuth2;
using Google.Apis.Drive.v3;
using Google.Apis.Http;
using JREnvioEmail.Dominio.Abstratas;
using JREnvioEmail.Dominio.Entidades;
using JREnvioEmail.Subdominio.Gmail;
using JREnvioEmail.Subdominio.Gmail.Apresentacao;
using MimeKit;
using Newtonsoft.Json;
using UtilTratarErros.Dominio.Entidades;

namespace EnvioEmailAPIGmail.Servico
{
    /// <summary>
    /// Sends with the Google account: the system credential (apigmail_credencial) signs the account in,
    /// its token is kept in apigmail_appdata, the attachments go to the account's Drive and their links
    /// go in the body; the message leaves by the Gmail API (users.messages.send), not by SMTP.
    /// </summary>
    public class GmailServico : BaseEmailServico
    {
        const string EnderecoDeEnvio = "https://gmail.googleapis.com/gmail/v1/users/me/messages/send";
        /// <summary>
        /// Null until VerificarConfiguracoes or the first EnviarEmail fills it; the upload window
        /// receives it, so it is set before any attachment goes up.
        /// </summary>
        private UserCredential _credencial;

        public GmailServico(EmailConfiguracao configuracao) : base(configuracao)
        {
        }

        public override void VerificarConfiguracoes()
        {
            ValidarConfiguracao();

            if (!string.IsNullOrWhiteSpace(Configuracao.CredencialdoSistema))
                _credencial = ObterCredencial();
        }

        /// <summary>
        /// The account is signed in if it was not yet; the whole message (RFC 822) goes in base64url.
        /// </summary>
        public override void EnviarEmail(Email email)
        {
            _credencial = _credencial ?? ObterCredencial();
            string corpo = email.Corpo;

            // With no attachments the body is sent as written; otherwise the returned links are
            // appended after it.
            if (email.Anexos.Any())
                corpo += ObterTextoDosLinks(SubirAnexosComProgresso(email.Anexos.ToList()), email.EhHTML);

            using (var mensagem = new MemoryStream())
            using (var cliente = new HttpClientFactory().CreateHttpClient(new CreateHttpClientArgs { Initializers = { _credencial } }))
            {
                MimeMessage.CreateFromMailMessage(CriarMensagem(email, corpo, false)).WriteTo(mensagem);
                // Standard base64 turned into base64url without padding: for example "ab+/cd=="
                // becomes "ab-_cd".
                var raw = Convert.ToBase64String(mensagem.ToArray()).TrimEnd('=').Replace('+', '-').Replace('/', '_');
                // Result blocks the calling thread until Gmail answers.
                var resposta = cliente.PostAsync(DriverGmailServico.ApontarParaODriveLocal(EnderecoDeEnvio),
                    new StringContent(JsonConvert.SerializeObject(new { raw }), Encoding.UTF8, "application/json")).Result;

                // A refused send throws RetornoErro with code 6 and Gmail's reply text.
                if (!resposta.IsSuccessStatusCode)
                    throw new RetornoErro("O Gmail recusou o e-mail: " + resposta.Content.ReadAsStringAsync().Result, 6, true);
            }
        }

        public void ExibirTelaDeAnexosGmail(Window janela)
        {
            // Signs in with ObterCredencial rather than reading _credencial, so it does not depend
            // on an earlier send.
            new TelaDeAnexosGmail(new DriverGmailServico(ObterCredencial())) { Owner = janela }.ShowDialog();
        }

        public UserCredential ObterCredencial()
        {
            if (string.IsNullOrWhiteSpace(Configuracao.CredencialdoSistema))
                throw new RetornoErro("Credencial do sistema não informada, selecione o arquivo da credencial.", 5, true);

            using (var credencialDoSistema = new MemoryStream(Encoding.UTF8.GetBytes(Configuracao.CredencialdoSistema)))
            {
                // The system credential's JSON gives the client secrets, and the account address
                // keys the token. CredencialGoogleNaConfiguracao keeps that token in the settings,
                // so a stored token is reused. The scopes are Drive files created by the app and
                // Gmail send.
                return GoogleWebAuthorizationBroker.AuthorizeAsync(GoogleClientSecrets.FromStream(credencialDoSistema).Secrets,
                    new[] { DriveService.Scope.DriveFile, "https://www.googleapis.com/auth/gmail.send" }, Configuracao.Email.Endereco, CancellationToken.None,
                    new CredencialGoogleNaConfiguracao(Configuracao)).Result;
            }
        }

        public static string ObterTextoDosLinks(List<string> links, bool ehHTML)
        {
            string quebra = ehHTML ? "<br/>" : Environment.NewLine;
            // Example: links "a" and "b" without HTML give two line breaks, "Anexos:", then "a"
            // and "b" each on its own line; with HTML the breaks are <br/>.
            return quebra + quebra + "Anexos:" + quebra + string.Join(quebra, links);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private List<string> SubirAnexosComProgresso(List<string> anexos)
        {
            var tela = new ProgressoDoUpload(anexos, _credencial);
            // ShowDialog blocks until the window closes, and only then are the links read.
            tela.ShowDialog();
            return tela.LinkDosAnexos;
        }
    }
}
