using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Windows;
using Google.Apis.Auth.OAuth2;
using Google.Apis.Drive.v3;
using JREnvioEmail.Dominio.Abstratas;
using JREnvioEmail.Dominio.Entidades;
using JREnvioEmail.Subdominio.Gmail;
using JREnvioEmail.Subdominio.Gmail.Apresentacao;
using UtilTratarErros.Dominio.Entidades;

namespace EnvioEmailAPIGmail.Servico
{
    /// <summary>
    /// Sends with the Google account: the system credential (apigmail_credencial) signs the account in,
    /// its token is kept in apigmail_appdata, the attachments go to the account's Drive and their links
    /// go in the body; the message leaves by the configured server (smtp.gmail.com).
    /// </summary>
    public class GmailServico : BaseEmailServico
    {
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
        /// Without a signed-in account the files are attached to the message.
        /// </summary>
        public override void EnviarEmail(Email email)
        {
            string corpo = email.Corpo;

            if (_credencial != null && email.Anexos.Any())
                corpo += ObterTextoDosLinks(SubirAnexosComProgresso(email.Anexos.ToList()), email.EhHTML);

            EnviarPeloServidorSMTP(email, corpo, _credencial == null);
        }

        public void ExibirTelaDeAnexosGmail(Window janela)
        {
            new TelaDeAnexosGmail(new DriverGmailServico(ObterCredencial())) { Owner = janela }.ShowDialog();
        }

        public UserCredential ObterCredencial()
        {
            if (string.IsNullOrWhiteSpace(Configuracao.CredencialdoSistema))
                throw new RetornoErro("Credencial do sistema não informada, selecione o arquivo da credencial.", 5, true);

            using (var credencialDoSistema = new MemoryStream(Encoding.UTF8.GetBytes(Configuracao.CredencialdoSistema)))
            {
                return GoogleWebAuthorizationBroker.AuthorizeAsync(GoogleClientSecrets.FromStream(credencialDoSistema).Secrets,
                    new[] { DriveService.Scope.DriveFile }, Configuracao.Email.Endereco, CancellationToken.None,
                    new CredencialGoogleNaConfiguracao(Configuracao)).Result;
            }
        }

        public static string ObterTextoDosLinks(List<string> links, bool ehHTML)
        {
            string quebra = ehHTML ? "<br/>" : Environment.NewLine;
            return quebra + quebra + "Anexos:" + quebra + string.Join(quebra, links);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private List<string> SubirAnexosComProgresso(List<string> anexos)
        {
            var tela = new ProgressoDoUpload(anexos, _credencial);
            tela.ShowDialog();
            return tela.LinkDosAnexos;
        }
    }
}
