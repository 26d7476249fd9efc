/*
 * Runs SQL text through one ODBC connection per instance. Select, Insert, Update and Delete each
 * open the shared connection, execute, and close it in a finally block. UpdateSemAbrirConexao
 * instead expects the caller to open and close the connection around it, so several updates can
 * share one open connection. Failures are rethrown as Exception with a fixed prefix before the
 * driver message.
 */
using System;
using System.Data;
using System.Data.Odbc;
using BancoDeDados.Dominio.Interfaces;

namespace BancoDeDados.Servico
{
    public class BancoDeDadosMySQLServico : IConexaoBancoDeDados
    {
        /// <summary>
        /// Created once from the connection string and reused by every call, being opened and
        /// closed repeatedly rather than recreated.
        /// </summary>
        readonly OdbcConnection _dbConexao;
        string erroDeConexao = "Erro na consulta SQL:";

        public BancoDeDadosMySQLServico(string conexao)
        {
            _dbConexao = new OdbcConnection(conexao);
        }

        public void OpenConnection()
        {
            try
            {
                // Open throws on a connection that is already open, so calling this twice without
                // CloseConnection fails with the prefixed message.
                _dbConexao.Open();
            }
            catch (Exception exc)
            {
                throw new Exception(erroDeConexao + exc.Message);
            }
        }

        public void CloseConnection()
        {
            try
            {
                // Closing only when the state is Open makes this a no-op after a failed open or a
                // second close, so finally blocks can call it unconditionally.
                if (_dbConexao.State == ConnectionState.Open)
                    _dbConexao.Close();
            }
            catch (Exception exc)
            {
                throw new Exception(erroDeConexao + exc.Message);
            }
        }

        public bool VerificarConexao()
        {
            try
            {
                // Any failure while opening or closing is turned into false instead of an
                // exception.
                OpenConnection();
                CloseConnection();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public void Delete(string query)
        {
            try
            {
                OpenConnection();
                OdbcCommand odbcCommand = new OdbcCommand(query, _dbConexao);
                odbcCommand.ExecuteNonQuery();
                odbcCommand.Dispose();
            }
            catch (Exception exc)
            {
                throw new Exception(erroDeConexao + exc.Message);
            }
            finally
            {
                CloseConnection();
            }
        }

        public void Insert(string query)
        {
            try
            {
                OpenConnection();
                OdbcCommand odbcCommand = new OdbcCommand(query, _dbConexao);
                odbcCommand.ExecuteNonQuery();
                odbcCommand.Dispose();
            }
            catch (Exception exc)
            {
                throw new Exception(erroDeConexao + exc.Message);
            }
            finally
            {
                CloseConnection();
            }
        }

        public DataTable Select(string query)
        {
            DataTable result = new DataTable();
            try
            {
                OpenConnection();
                OdbcCommand odbcCommand = new OdbcCommand(query, _dbConexao);
                // Load reads every row into the DataTable before the finally block closes the
                // connection, which the reader needs to stay open.
                result.Load(odbcCommand.ExecuteReader());
                return result;
            }
            catch (Exception exc)
            {
                throw new Exception(erroDeConexao + exc.Message);
            }
            finally
            {
                CloseConnection();
            }
        }

        public void Update(string query)
        {
            try
            {
                OpenConnection();
                OdbcCommand odbcCommand = new OdbcCommand(query, _dbConexao);
                odbcCommand.ExecuteNonQuery();
                odbcCommand.Dispose();
            }
            catch (Exception exc)
            {
                throw new Exception(erroDeConexao + exc.Message);
            }
            finally
            {
                CloseConnection();
            }

        }

        public void UpdateSemAbrirConexao(string query)
        {
            try
            {
                // There is no OpenConnection here, so the command runs on the connection the
                // caller opened, and on success the connection stays open.
                OdbcCommand odbcCommand = new OdbcCommand(query, _dbConexao);
                odbcCommand.ExecuteNonQuery();
                odbcCommand.Dispose();
            }
            catch (Exception exc)
            {
                // On failure the connection is closed before rethrowing, so the caller's later
                // CloseConnection does nothing.
                CloseConnection();
                throw new Exception(erroDeConexao + exc.Message);
            }
            
        }
    }
}
