/*
 * Shared base for the email senders: it holds the configuration, validates it, and builds and
 * sends a MailMessage over SMTP, while subclasses decide in EnviarEmail and VerificarConfiguracoes
 * how to use these helpers. ValidarConfiguracao throws the RetornoErro from
 * EmailConfiguracao.EhValido unless it is the success entry. CriarMensagem checks every recipient
 * first, so an invalid address stops the send before any connection is opened.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Mail;
using System.Text;
using JREnvioEmail.Dominio.Entidades;
using JREnvioEmail.Dominio.Interfaces;
using UtilTratarErros.Dominio.Constantes;
using UtilTratarErros.Dominio.Entidades;

namespace JREnvioEmail.Dominio.Abstratas
{
    public abstract class BaseEmailServico : IEnvioEmailService
    {
        /// <summary>
        /// ObterEmailConfiguracao returns this field, and the service layer saves that returned
        /// value after each send or check, so whatever a subclass leaves here is what gets stored.
        /// </summary>
        public EmailConfiguracao Configuracao;

        public abstract void EnviarEmail(Email email);
        public abstract void VerificarConfiguracoes();

        public BaseEmailServico(EmailConfiguracao configuracao)
        {
            this.Configuracao = configuracao;
        }

        public virtual EmailConfiguracao ObterEmailConfiguracao() => this.Configuracao;

        protected void ValidarConfiguracao()
        {
            RetornoErro retorno = EmailConfiguracao.EhValido(this.Configuracao);

            // Any result other than the success entry is thrown as the exception itself.
            if (retorno != TabelaDeErros.Sucesso)
                throw retorno;
        }

        /// <summary>
        /// Sends through the configured SMTP server, with the password where one is stored.
        /// </summary>
        protected void EnviarPeloServidorSMTP(Email email, string corpo, bool anexarArquivos)
        {
            // The message and the client are both disposed whether the send finishes or throws;
            // Porta() uses Convert.ToInt32, so a non-numeric port throws here.
            using (var mensagem = CriarMensagem(email, corpo, anexarArquivos))
            using (var cliente = new SmtpClient(this.Configuracao.SMTP, this.Configuracao.Porta()) { EnableSsl = this.Configuracao.SSL })
            {
                // With no stored password, no credentials are set on the client.
                if (!string.IsNullOrWhiteSpace(this.Configuracao.Senha))
                    cliente.Credentials = new NetworkCredential(this.Configuracao.Email.Endereco, this.Configuracao.Senha);

                cliente.Send(mensagem);
            }
        }

        /// <summary>
        /// The message from the configured address: the first address receives it, the others go in copy.
        /// </summary>
        protected MailMessage CriarMensagem(Email email, string corpo, bool anexarArquivos)
        {
            if (!email.EhValido())
                throw new RetornoErro("Destinatário inválido, verifique o e-mail informado.", 4, true);

            var mensagem = new MailMessage();
            mensagem.From = new MailAddress(this.Configuracao.Email.Endereco, this.Configuracao.Remetente);
            // The first parsed recipient becomes To; the rest, filtered again for validity, go to
            // CC.
            mensagem.To.Add(email.ObterDestinatarioPrincipal());
            email.ObterDestinatariosEmCopia().ForEach(i => mensagem.CC.Add(i));
            mensagem.Subject = email.Assunto;
            mensagem.Body = corpo;
            mensagem.IsBodyHtml = email.EhHTML;
            mensagem.SubjectEncoding = mensagem.BodyEncoding = Encoding.UTF8;

            // Each part gets a Content-ID, as .NET Framework gives one and Mono does not.
            if (anexarArquivos)
                email.Anexos.ToList().ForEach(i => mensagem.Attachments.Add(new Attachment(i) { ContentId = Guid.NewGuid().ToString("N") }));
            // The caller owns the returned message and must dispose it, as EnviarPeloServidorSMTP
            // does with its using block.
            return mensagem;
        }
    }
}
