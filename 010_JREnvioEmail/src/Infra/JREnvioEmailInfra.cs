/*
 * Data access for the e-mail module over the MySQL connection inherited from BaseInfraODBC. It
 * reads the usuarios table and reads and writes the sender settings kept in the empresa table. The
 * constructor first makes sure the apigmail_credencial column exists, so the SELECT in
 * ObterConfiguracaoEmail can name it. Values written back are placed into the SQL text after
 * passing through EscaparValor.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using BancoDeDados.Dominio.Entidades;
using BancoDeDados.Dominio.Interfaces;
using BancoDeDados.Servico;
using JREnvioEmail.Dominio.Entidades;
using JREnvioEmail.Util;

namespace JREnvioEmail.Infra
{
    public class JREnvioEmailInfra : BaseInfraODBC
    {
        public JREnvioEmailInfra(BancoDeDadosMySQLServico conexao) : base(conexao)
        {
            VerificarTabelas();
        }

        public List<Usuario> ObterUsuarios()
        {
            var listaUsuarios = new List<Usuario>();

            var cmdConfiguracaoUsuarios = $@"SELECT * FROM usuarios order by usuario ";               

            foreach (DataRow dr in _conexaoBanco.Select(cmdConfiguracaoUsuarios).Rows)
            {
                // Rows come back ordered by the usuario column, and each one becomes a Usuario
                // built from codigo, usuario, senha and permissao.
                listaUsuarios.Add(new Usuario(Convert.ToInt32(dr["codigo"]),Convert.ToString(dr["usuario"]),
                    Convert.ToString(dr["senha"]),Convert.ToString(dr["permissao"])));
            }
            return listaUsuarios;
        }
        public List<EmailConfiguracao> ObterConfiguracaoEmail()
        {
            List<EmailConfiguracao> list = new List<EmailConfiguracao>();
            var cmdEmail = $@"SELECT email,senha,smtp,portasmtp,EmailSSL,smtpautentica,apigmail_appdata,apigmail_credencial,fantasia FROM empresa";

            // One EmailConfiguracao is built per empresa row; EmailSSL is true only for the exact
            // text T, so t, S or an empty value all read as false.
            foreach (DataRow dr in _conexaoBanco.Select(cmdEmail).Rows)
            {
                 list.Add(new EmailConfiguracao(
                    new EnderecoEmail(Convert.ToString(dr["email"])),
                    Convert.ToString(dr["senha"]),
                    Convert.ToString(dr["smtp"]),
                    Convert.ToString(dr["portasmtp"]),
                    Convert.ToString(dr["EmailSSL"])=="T",
                    Convert.ToString(dr["smtpautentica"]),
                    Convert.ToString(dr["apigmail_appdata"]),
                    Convert.ToString(dr["apigmail_credencial"]),
                    Convert.ToString(dr["fantasia"])
                    ));
            }

            return list;
        }
       


        public void SalvarConfiguracaoEmail(EmailConfiguracao configuraca)
        {
            // The UPDATE has no WHERE clause, so every row of empresa receives the same values;
            // fantasia is read by ObterConfiguracaoEmail but not written here.
            var cmdEmail = $@"update empresa set ";

            cmdEmail += " email='" + EscaparValor(configuraca.Email.Endereco) + "', ";
            cmdEmail += " senha='" + EscaparValor(configuraca.Senha) + "', ";
            cmdEmail += " smtp='" + EscaparValor(configuraca.SMTP) + "', ";
            cmdEmail += " portasmtp='" + EscaparValor(configuraca.PortaSMTP) + "', ";
            cmdEmail += " EmailSSL='" + EscaparValor(configuraca.ObterSSL()) + "', ";
            cmdEmail += " smtpautentica='" + EscaparValor(configuraca.MetodoDeAutenticacao) + "', ";
            cmdEmail += " apigmail_appdata='" + EscaparValor(configuraca.CredencialDoCliente) + "', ";
            cmdEmail += " apigmail_credencial='" + EscaparValor(configuraca.CredencialdoSistema) + "'; ";

            _conexaoBanco.Update(cmdEmail);
        }

        private static string EscaparValor(object valor)
        {
            // Backslashes are doubled first, then single quotes, so d'agua becomes d''agua and
            // C:\x becomes C:\\x; a null value converts to an empty string.
            return Convert.ToString(valor).Replace("\\", "\\\\").Replace("'", "''");
        }


   


        /// <summary>
        /// Adds the apigmail_credencial column only when information_schema reports it missing from
        /// the current database, so it is safe to run on every start.
        /// </summary>
        public void VerificarTabelas()
        {
        
            ValidaSeUmComandoEhValidoCasoNaoSejaExecutaOASerExecutado("SELECT * FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'empresa' AND COLUMN_NAME = 'apigmail_credencial';",
                "ALTER TABLE `empresa` ADD COLUMN `apigmail_credencial` VARCHAR(5000) NOT NULL DEFAULT ''");
        }

        private void ValidaSeUmComandoEhValidoCasoNaoSejaExecutaOASerExecutado(string comandoASerValidado, string comandoASerExecutado)
        {
            if (string.IsNullOrEmpty(comandoASerValidado))
                return;

            if (string.IsNullOrEmpty(comandoASerExecutado))
                return;

            // The second command runs only when the check query returns zero rows; an empty check
            // or an empty command makes the method do nothing.
            var dtTable = _conexaoBanco.Select(comandoASerValidado).Rows;

            if (dtTable.Count.Equals(0))
                _conexaoBanco.Update(comandoASerExecutado);
        }
    }
}
