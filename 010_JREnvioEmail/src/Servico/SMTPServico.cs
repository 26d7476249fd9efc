using JREnvioEmail.Dominio.Abstratas;
using JREnvioEmail.Dominio.Entidades;

namespace JREnvioEmailDominio.Servico
{
    /// <summary>
    /// Sends by the company's SMTP server with the files attached to the message.
    /// </summary>
    public class SMTPServico : BaseEmailServico
    {
        public SMTPServico(EmailConfiguracao configuracao) : base(configuracao)
        {
        }

        /// <summary>
        /// For the known providers the server is the provider's own, whatever was typed.
        /// </summary>
        public override void VerificarConfiguracoes()
        {
            ValidarConfiguracao();

            string smtp = EnderecoEmail.ObterSMTP(Configuracao.Email.Endereco);
            if (smtp != null)
                Configuracao = new EmailConfiguracao(Configuracao.Email, Configuracao.Senha, smtp, Configuracao.PortaSMTP, Configuracao.SSL,
                    Configuracao.MetodoDeAutenticacao, Configuracao.CredencialDoCliente, Configuracao.CredencialdoSistema, Configuracao.Remetente);
        }

        public override void EnviarEmail(Email email) => EnviarPeloServidorSMTP(email, email.Corpo, true);
    }
}
