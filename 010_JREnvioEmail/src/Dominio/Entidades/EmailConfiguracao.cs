/*
 * Mail account settings: address, password, server, port, SSL flag, authentication method and two
 * credential strings, plus a sender name that defaults to the address. EhValido returns a
 * RetornoErro instead of throwing, and callers turn a non-success result into an exception. Google
 * accounts are recognised by EstahUsandoContaGoogle from the client credential and by EhValido
 * from "gmail" in the server or address, and the latter pass validation without a password.
 */
using System;
using UtilTratarErros.Dominio.Entidades;
using UtilTratarErros.Dominio.Constantes;

namespace JREnvioEmail.Dominio.Entidades
{
    public class EmailConfiguracao
    {
        /// <summary>
        /// Fills fixed defaults: port 587, SSL on and basic authentication; Remetente is not set
        /// here and stays null.
        /// </summary>
        public EmailConfiguracao(EnderecoEmail email, string senha, bool ehVazio = false)
        {
            this.Email = email;
            this.Senha = senha;
            this.SMTP = "smtp.com.br";
            this.PortaSMTP = "587";
            this.SSL = true;
            this.MetodoDeAutenticacao = "1 - Básica";
            this.CredencialDoCliente = "";
            this.CredencialdoSistema = "";
            this.EhVazio = ehVazio;
        }

        /// <summary>
        /// Senha and portaSMTP are trimmed, so a null in either throws; EhVazio stays false.
        /// </summary>
        public EmailConfiguracao(EnderecoEmail email, string senha, string sMTP, string portaSMTP, bool sSL, string metodoDeAutenticacao, string credencialDoCliente, string credencialdoSistema, string remetente = null)
        {
            this.Email = email;
            this.Senha = senha.Trim();
            this.SMTP = sMTP;
            this.PortaSMTP = portaSMTP.Trim();
            this.MetodoDeAutenticacao = metodoDeAutenticacao;
            this.SSL = sSL;
            this.CredencialDoCliente = credencialDoCliente;
            this.CredencialdoSistema = credencialdoSistema;
            this.Remetente = remetente ?? email.Endereco;
        }

        public string Remetente { get; private set; }
        public EnderecoEmail Email { get; private set; }
        public string Senha { get; private set; }
        public string SMTP { get; private set; }
        public string PortaSMTP { get; private set; }
        /// <summary>
        /// Throws FormatException when PortaSMTP is not an integer, which EhValido checks first
        /// with TryParse; a value passed as " 465 " is trimmed by the constructor and gives 465.
        /// </summary>
        public int Porta() => Convert.ToInt32(this.PortaSMTP);
        public string MetodoDeAutenticacao { get; private set; }
        public bool SSL { get; private set; }
        public string CredencialDoCliente { get; private set; }
        public string CredencialdoSistema { get; private set; }
        public string ObterSSL() => this.SSL ? "T" : "F";
        public bool EhVazio { get; private set; } = false;

        public bool EstahUsandoContaGoogle() => !string.IsNullOrWhiteSpace(this.CredencialDoCliente);

        public static RetornoErro EhValido(EmailConfiguracao configuracao)
        {
            if (configuracao == null)
            {
                return new RetornoErro("Configuração de email inválida, configure novamente seu email.", 2, true);
            }
            else if ((configuracao.EhVazio || configuracao.SMTP.Contains("gmail")) || configuracao.Email.Endereco.Contains("gmail.com"))
            {
                return TabelaDeErros.Sucesso; //A conta Google entra pela credencial e envia pela API do Gmail, sem senha
            }
            else if (!EnderecoEmail.EhValido(configuracao.Email) || (string.IsNullOrWhiteSpace(configuracao.Senha) && !configuracao.Email.Endereco.Contains("@gmail.com")))
            {
                return new RetornoErro("Configuração de email inválida, configure novamente seu email.", 2, true);
            }
            else if (!int.TryParse(configuracao.PortaSMTP, out int porta))
            {
                return new RetornoErro("Porta inválida.", 3, false);
            }
            else
                return TabelaDeErros.Sucesso;
        }

        public static bool EstahPreenchido(EmailConfiguracao configuracao)
        {
            // && binds tighter than ||, so this means (valid address and a password) or a client
            // credential present; an account with only a client credential counts as filled.
            return EnderecoEmail.EhValido(configuracao.Email) && !string.IsNullOrWhiteSpace(configuracao.Senha) || !string.IsNullOrWhiteSpace(configuracao.CredencialDoCliente);
        }

        /// <summary>
        /// These two setters are the only way to change the configuration after construction.
        /// </summary>
        public void AdicionarCredencialDoCliente(string credencialDoCliente)
        {
            this.CredencialDoCliente = credencialDoCliente;
        }
        public void AdicionarCredencialDoSistema(string credencialDoSistema)
        {
            this.CredencialdoSistema = credencialDoSistema;
        }
    }
}
