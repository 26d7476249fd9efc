/*
 * Application service between the windows and storage: it reads users and the stored email
 * configuration, picks a sender for a configuration, verifies it, sends, and saves the
 * configuration the sender returns. The Gmail sender is chosen when a client credential is present
 * or the server name contains "gmail"; otherwise SMTPServico is used. Settings are saved only
 * after VerificarConfiguracoes returns without throwing, and on a send only after EnviarEmail also
 * succeeds.
 */
using EnvioEmailAPIGmail.Servico;
using JREnvioEmail.Dominio.Entidades;
using JREnvioEmail.Dominio.Interfaces;
using JREnvioEmail.Infra;
using JREnvioEmailDominio.Servico;
using System.Collections.Generic;
using System.Linq;

namespace JREnvioEmail.Servico
{
    public class JREnvioEmailServico
    {
        private readonly JREnvioEmailInfra _infra;


        public JREnvioEmailServico(JREnvioEmailInfra infra)
        {
            this._infra = infra;
        }

        public void EnviarEmail(Email email)
        {
            EmailConfiguracao emailConfiguracao = this.ObterConfiguracaoDoEmail();
            // Uses the first stored configuration; with none stored, this is null and
            // ObterServicoEmail throws when it reads its fields.
            this.EnviarEmail(emailConfiguracao, email);
        }

        public void EnviarEmail(EmailConfiguracao config, Email email)
        {
            IEnvioEmailService envioEmailService = ObterServicoEmail(config);

            envioEmailService.VerificarConfiguracoes();
            envioEmailService.EnviarEmail(email);
            
            // Saved after the send, so the configuration the sender returns is what gets stored.
            this._infra.SalvarConfiguracaoEmail(envioEmailService.ObterEmailConfiguracao());

        }


        public void SomenteEnviarEmail(ParametrosJson args)
        {
            // Sends with the stored configuration; the JSON title becomes the subject.
            this.EnviarEmail(new Email(args.Destinatario, args.Titulo, args.Corpo, args.Anexos));
        }
        public EmailConfiguracao ObterConfiguracaoDoEmail() => _infra.ObterConfiguracaoEmail().FirstOrDefault();
        public List<Usuario> ObterUsuarios() => _infra.ObterUsuarios();
        public void SalvarConfiguracoesDoEmail(EmailConfiguracao configuracao)
        {
            IEnvioEmailService envioEmailService = ObterServicoEmail(configuracao);

            envioEmailService.VerificarConfiguracoes();

            this._infra.SalvarConfiguracaoEmail(envioEmailService.ObterEmailConfiguracao());
        }

        private IEnvioEmailService ObterServicoEmail(EmailConfiguracao configuracao)
        {
            if (!string.IsNullOrWhiteSpace(configuracao.CredencialDoCliente) || configuracao.SMTP.Contains("gmail"))
                return this.ObterServicoGmail(configuracao);
            else
                return new SMTPServico(configuracao);
        }

        /// <summary>
        /// Public so MotorMainWindow can reach Gmail-only features such as the attachments screen.
        /// </summary>
        public GmailServico ObterServicoGmail(EmailConfiguracao configuracao)
        {
            return new GmailServico(configuracao);
        }


    }
}
