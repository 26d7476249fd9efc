/*
 * Implements IConexaoBancoDeDados with the MySql.Data client, using one MySqlConnection per
 * instance. The connection is opened and closed around each Select, Insert, Update and Delete, and
 * errors are rethrown under a fixed prefix. UpdateSemAbrirConexao and VerificarConexao throw
 * NotSupportedException, so callers needing an update on an already open connection or a
 * connection check cannot use this implementation.
 */
using BancoDeDados.Dominio.Interfaces;
using MySql.Data.MySqlClient;
using System;
using System.Data;

namespace BancoDeDados.Servico
{
    public class BancoDeDadosMysqlClientServico : IConexaoBancoDeDados
    {
        /// <summary>
        /// Built once from the connection string and reused. Each operation reopens it, so
        /// operations must not overlap on one instance.
        /// </summary>
        private readonly MySqlConnection _mysqlConnection;
        private readonly string erroDeConexao = "Erro na consulta SQL:";

        public BancoDeDadosMysqlClientServico(string conexao)
        {
            _mysqlConnection = new MySqlConnection(conexao);
        }

        public void CloseConnection()
        {
            try
            {
                // Checking State first lets the finally blocks call this even when OpenConnection
                // failed.
                if (_mysqlConnection.State == ConnectionState.Open)
                    _mysqlConnection.Close();
            }
            catch (Exception exc)
            {
                throw new Exception(erroDeConexao + exc.Message);
            }
        }

        public void Delete(string query)
        {
            try
            {
                OpenConnection();
                MySqlCommand mySqlCommand = new MySqlCommand(query, _mysqlConnection);
                // The affected row count returned by ExecuteNonQuery is discarded, so callers
                // cannot tell whether any row was deleted.
                mySqlCommand.ExecuteNonQuery();
                mySqlCommand.Dispose();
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
                MySqlCommand mySqlCommand = new MySqlCommand(query, _mysqlConnection);
                mySqlCommand.ExecuteNonQuery();
                mySqlCommand.Dispose();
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

        public void OpenConnection()
        {
            try
            {
                _mysqlConnection.Open();
            }
            catch (Exception exc)
            {
                // Wraps the failure as a plain Exception whose message is the prefix followed by
                // the driver's message; the original exception is not attached as an inner
                // exception.
                throw new Exception(erroDeConexao + exc.Message);
            }
        }

        public DataTable Select(string query)
        {
            DataTable result = new DataTable();
            try
            {
                OpenConnection();
                MySqlCommand mySqlCommand = new MySqlCommand(query, _mysqlConnection);
                // Load consumes the whole reader before the finally block closes the connection.
                result.Load(mySqlCommand.ExecuteReader());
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
                MySqlCommand mySqlCommand = new MySqlCommand(query, _mysqlConnection);
                mySqlCommand.ExecuteNonQuery();
                mySqlCommand.Dispose();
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
            // Always throws, unlike the ODBC implementation, which runs on an already open
            // connection.
            throw new NotSupportedException();
        }

        public bool VerificarConexao()
        {
            throw new NotSupportedException();
        }
    }
}
