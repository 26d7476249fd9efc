/*
 * User record with code, name, password and an access string.
 */
using System;

namespace JREnvioEmail.Dominio.Entidades
{
    public class Usuario
    {

        public Usuario(int codigo, string nome, string senha, string acesso)
        {
            Codigo = codigo;
            Nome = nome;
            Senha = senha;
            Acesso = acesso;
        }

        public int Codigo { get; private set; }
        public string Nome { get; private set; }
        public string Senha { get; private set; }
        public string Acesso { get; private set; }

        /// <summary>
        /// Both sides are upper-cased, so "Abc" matches "aBC"; a null on either side throws.
        /// </summary>
        public bool ValidarSenha(string senha) => Senha.ToUpper().Equals(senha.ToUpper());

        public bool PossuiAcesso()
        {
            // Access depends only on the character at index 39 being '1'.
            return Acesso[39].Equals('1');
        }
    }
}
