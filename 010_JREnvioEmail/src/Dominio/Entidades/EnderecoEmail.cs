using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace JREnvioEmail.Dominio.Entidades
{
    public class EnderecoEmail
    {
        public string Endereco { get; private set; }
        public bool Validado { get => EhValido(this); }

        internal static string ObterSMTP(string endereco)
        {
            string dominio = endereco.Substring(endereco.LastIndexOf('@')+1).Replace(".br","");
            switch (dominio)
            {
                case "outlook.com":
                case "live.com":
                case "hotmail.com":
                    return "smtp.office365.com";
                case "yahoo.com":
                    return "smtp.mail.yahoo.com";
                case "terra.com":
                    return "smtp.terra.com.br";
                case "uol.com":
                    return "smtps.uol.com.br";
                default:
                    // Unlisted domains give null.
                    return null;
            }
        }

        public EnderecoEmail(string endereco)
        {
            this.Endereco = endereco;
        }

        internal static List<EnderecoEmail> ObterListaDeEnderecoEmailDeUmaString(string destinatario)
        {
            List<string> arrayEmails = new List<string>(destinatario.Replace(",", ";").Replace(" ", "").Split(Convert.ToChar(';')));
            return arrayEmails.Where(i => !string.IsNullOrWhiteSpace(i)).Select(i => new EnderecoEmail(i)).ToList();
        }

        private static bool ValidarDestinatarioEhValido(string destinatario)
        {
            if (String.IsNullOrWhiteSpace(destinatario))
                return false;

            try
            {
                destinatario = Regex.Replace(destinatario, @"(@)(.+)$", s => {
                    var idn = new IdnMapping();
                    // Pegar parte do domínio e converter para caracteRes, aceitando Unicode
                    var domainName = idn.GetAscii(s.Groups[2].Value);
                    // Retorna o endereço de email completo
                    return s.Groups[1].Value + domainName;
                },
                RegexOptions.None, TimeSpan.FromMilliseconds(200));
            }
            catch (RegexMatchTimeoutException)
            {
                return false;
            }
            catch (ArgumentException)
            {
                // GetAscii throws ArgumentException for a domain it cannot map, for example one
                // with an empty label, and that counts as invalid.
                return false;
            }

            try
            {
                return Regex.IsMatch(destinatario, @"^[^@\s]+@[^@\s]+\.[^@\s]+$",
                    RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(250));
            }
            catch (RegexMatchTimeoutException)
            {
                return false;
            }
        }
        public static bool EhValido(EnderecoEmail endereco)
        {
            if (endereco == null)
                return false;

            return ValidarDestinatarioEhValido(endereco.Endereco);
        }


    }
}
