/*
 * Contract for an email sender: return its configuration, verify its settings, and send a message.
 */
using JREnvioEmail.Dominio.Entidades;

namespace JREnvioEmail.Dominio.Interfaces
{
    public interface IEnvioEmailService
    {
        EmailConfiguracao ObterEmailConfiguracao();
        void VerificarConfiguracoes();
        void EnviarEmail(Email email);
    }
}
