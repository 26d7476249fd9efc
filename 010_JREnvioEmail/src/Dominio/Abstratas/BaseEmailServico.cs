using JREnvioEmail.Dominio.Entidades;
using JREnvioEmail.Dominio.Interfaces;

namespace JREnvioEmail.Dominio.Abstratas
{
    public abstract class BaseEmailServico : IEnvioEmailService
    {
        public EmailConfiguracao Configuracao;

        public abstract void EnviarEmail(Email email);
        public abstract void VerificarConfiguracoes();

        public BaseEmailServico(EmailConfiguracao configuracao)
        {
            this.Configuracao = configuracao;
        }

        public virtual EmailConfiguracao ObterEmailConfiguracao() => this.Configuracao;
    }
}
