using Criptografia.Dominio.Entidades;
using System.Collections.Generic;
using System.Security.Cryptography;

namespace Criptografia.Dominio.Interfaces
{
    /// <summary>
    /// Saves and reads connections in the encrypted file, one entry per line.
    /// </summary>
    public interface ICriptografiaAplicacao
    {
        /// <summary>
        /// Recebe uma lista de entidades <see cref="ConexaoODBC"/>, a string é confeccionada e depois criptografa, após salva dentro do arquivo ".txt" -> criptografado
        /// </summary>
        /// <param name="conexaoODBC">Entidade da conexão odbc</param>
        void SalvarStringDeConexao(List<ConexaoODBC> conexaoODBC);

        /// <summary>
        /// Descriptografa a string contida no arquivo e retorna uma string odbc válida que pode ser utilizada
        /// </summary>
        /// <returns>Retorna uma lista de string odbc, que pode ser usada nas conexões</returns>
        List<string> ObterListaStringDeConexaoDecifrada();

        /// <summary>
        /// Obtém uma lista de entidades odbc, que podem oferecer a montagem positiva da string que o odbc pode utilizar
        /// </summary>
        /// <returns>Esperam-se que a lista seja positiva</returns>
        List<ConexaoODBC> ObterConexoesODBCSalvas();

        /// <summary>
        /// Obtém uma entidade da conexão odbc usada para salvar no arquivo
        /// </summary>
        /// <returns>Retorna uma entidade</returns>
        ConexaoODBC ObterConexaoODBCPadrao();

    }
}
