/*
 * Email message model: recipients come from one string of addresses separated by commas or
 * semicolons, the first becomes the main recipient and the rest go in copy. HTML mode is inferred
 * from the body containing a DOCTYPE marker, and attachments are file paths kept in a list.
 * EhValido checks every recipient, and the send path calls it before reading the main and copy
 * recipients.
 */
using System.Collections.Generic;
using System.Linq;

namespace JREnvioEmail.Dominio.Entidades
{
    public class Email
    {
        /// <summary>
        /// This constructor leaves Destinatarios and Corpo null, so CriarEmail must run before
        /// EhValido, EhHTML or the recipient getters are used.
        /// </summary>
        public Email()
        {
            this.Anexos = new List<string>();
        }
        public Email(string destinatario, string assunto, string corpo, string[] anexos)
        {
            Destinatarios = EnderecoEmail.ObterListaDeEnderecoEmailDeUmaString(destinatario);
            Assunto = assunto;
            Corpo = corpo;
            // The paths are copied into a new list, so later AdicionarAnexo calls do not touch the
            // caller's array.
            Anexos = new List<string>(anexos);
        }

        public Email(string destinatario, string assunto, string corpo)
        {
            Destinatarios = EnderecoEmail.ObterListaDeEnderecoEmailDeUmaString(destinatario);
            Assunto = assunto;
            Corpo = corpo;
            Anexos = new List<string>();
        }

        public void CriarEmail(string destinatario, string assunto, string corpo)
        {
            Destinatarios = EnderecoEmail.ObterListaDeEnderecoEmailDeUmaString(destinatario);
            Assunto = assunto;
            Corpo = corpo;
            this.Anexos = new List<string>();
        }
        private List<EnderecoEmail> Destinatarios { get; set; }
        public string Assunto { get; private set; }
        public string Corpo { get; private set; }
        public IList<string> Anexos { get; private set; }
        /// <summary>
        /// The match is case-sensitive: a body with "&lt;!doctype html&gt;" in lower case is sent
        /// as plain text.
        /// </summary>
        public bool EhHTML { get => Corpo.Contains("<!DOCTYPE html>"); }

        public void AdicionarAnexo(string anexo) 
        {
            Anexos.Add(anexo);
        }

        public string ObterDestinatarioPrincipal()
        {
            // Needs at least one parsed recipient.
            return Destinatarios.FirstOrDefault().Endereco;
        }

        public List<string> ObterDestinatariosEmCopia()
        {
            List<EnderecoEmail> enderecosEmails = new List<EnderecoEmail>(Destinatarios);
            enderecosEmails.RemoveAt(0);
            return enderecosEmails.Where(i=>EnderecoEmail.EhValido(i)).Select(i=>i.Endereco).ToList();

        }
        public bool EhValido()
        {
            foreach (var destinatario in Destinatarios)
            {
                if (!EnderecoEmail.EhValido(destinatario))
                {
                    return false;
                }
            }
            return true;

        }

    }
}
