/*
 * Holds the six fields of one MySQL connection, together with validation and three
 * connection-string formats. Properties are set only in the constructor, so the windows build a
 * new instance from their fields instead of editing an existing one.
 */
using System;

namespace Criptografia.Dominio.Entidades
{
    public class ConexaoODBC
    {
        public string Nome { get; private set; }
        public string Servidor { get; private set; }
        public string Porta { get; private set; }
        public string Usuario { get; private set; }
        public string Senha { get; private set; }

        public string Banco { get; private set; }

        public ConexaoODBC(string nome, string servidor, string porta, string usuario, string senha, string banco)
        {
            Nome = nome;
            Servidor = servidor;
            Porta = porta;
            Usuario = usuario;
            Senha = senha;
            Banco = banco;
        }

        public bool EhValido()
        {
            // Fields are checked in order, and the first blank one throws with its own message, so
            // this never returns false; Senha is not checked, so an empty password passes.
            if (string.IsNullOrWhiteSpace(Nome))
                throw new Exception("Nome da conexão está vazio , verifique");
            if (string.IsNullOrWhiteSpace(Servidor))
                throw new Exception("Nome do Servidor da conexão está vazio , verifique");
            if (string.IsNullOrWhiteSpace(Porta))
                throw new Exception("Porta da conexão está vazia , verifique");
            if (string.IsNullOrWhiteSpace(Usuario))
                throw new Exception("Nome do usuario está vazio , verifique");
            if (string.IsNullOrWhiteSpace(Banco))
                throw new Exception("Nome do Banco está vazio , verifique");

            return true;
        }

        public string ObterStringCompleta()
        {
            // Only this format includes the name, in a nome= key ahead of the server settings.
            return $"nome={Nome};server={Servidor};Uid={Usuario};Pwd={Senha};port={Porta};database={Banco};Connection Timeout = 5;";
        }
        /// <summary>
        /// Same as ObterStringConexaoOdbc plus a 5-second connection timeout, so a test against an
        /// unreachable server gives up after about 5 seconds.
        /// </summary>
        public string ObterStringConexaoOdbcParaTeste()
        {
            return $"server={Servidor};Uid={Usuario};Pwd={Senha};port={Porta};database={Banco};Connection Timeout = 5;";
        }
        public string ObterStringConexaoOdbc()
        {
            return $"server={Servidor};Uid={Usuario};Pwd={Senha};port={Porta};database={Banco};";
        }

    }
}
