using Criptografia.Dominio.Entidades;

namespace Compartilhado.Dominio.Entidades
{
    /// <summary>
    /// Conexão ODBC (DSN) lida do registro do Windows: a mesma ConexaoODBC da Criptografia,
    /// construída na ordem em que o registro é lido.
    /// </summary>
    public class ConexaoODBCDSN : ConexaoODBC
    {
        public string banco => Banco;
        public string porta => Porta;
        public string usuario => Usuario;
        public string senha => Senha;
        public string servidor => Servidor;

        public ConexaoODBCDSN(string nome, string banco, string porta, string usuario, string senha, string servidor)
            : base(nome, servidor, porta, usuario, senha, banco)
        {
        }
    }
}
