/*
 * Immutable holder for an attachment name, set once at construction.
 */
namespace JREnvioEmail.Subdominio.Gmail.Dominio.Entidades
{
    internal class AnexoGmail
    {
        public AnexoGmail(string nome)
        {
            Nome = nome;
        }

        public string Nome { get; }
    }
}
