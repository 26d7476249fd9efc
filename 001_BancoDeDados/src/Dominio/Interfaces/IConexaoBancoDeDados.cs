/*
 * Contract for running raw SQL strings, checking a connection, and opening or closing it
 * explicitly for UpdateSemAbrirConexao.
 */
using System.Data;

namespace BancoDeDados.Dominio.Interfaces
{
    public interface IConexaoBancoDeDados
    {
        bool VerificarConexao();
        DataTable Select(string query);
        void Insert(string query);
        void Update(string query);
        void Delete(string query);
        void OpenConnection();
        void CloseConnection();
        void UpdateSemAbrirConexao(string query);
    }
}
