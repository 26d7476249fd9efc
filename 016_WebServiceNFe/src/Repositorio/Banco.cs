/*
 * Wraps one ODBC connection, opened in the constructor and held for the instance's lifetime, and
 * every repository statement runs through it. The parameterised overloads bind values to the ?
 * markers through CriarComando, while the plain overloads run the SQL text as given. Errors during
 * execution are caught, not thrown. Inserts and updates record the message in _ErroSQL and send it
 * to JRLogController for the given Empresa; selects only record it and return null.
 */
using System;
using System.Data;
using System.Data.Odbc;
using WebServiceNFe.Dominio;

namespace WebServiceNFe.Repositorio
{

    public class Banco
    {
        /// <summary>
        /// Cleared when a parameterised insert or update starts, so a check after one tells of that
        /// statement and not of an earlier failure on the same instance.
        /// </summary>
        public string _ErroSQL { get; private set; } = null;

        protected OdbcConnection _dbConnection = new OdbcConnection();

        protected OdbcCommand _select = new OdbcCommand();

        protected OdbcDataReader _odbcDataReader;
        public Banco(string conexao)
        {
            // An empty connection string falls back to a fixed DSN. Open runs here, so a bad
            // connection fails the construction rather than the first query.
            _dbConnection.ConnectionString = conexao != "" ? conexao : "DSN=RALTERO";
            _dbConnection.Open();
        }

        private OdbcCommand CriarComando(string comandoSQL, object[] parametros)
        {
            OdbcCommand comando = new OdbcCommand(comandoSQL, this._dbConnection);
            if (parametros != null)
            {
                foreach (var parametro in parametros)
                    comando.Parameters.AddWithValue("@p" + comando.Parameters.Count, parametro ?? DBNull.Value);
            }
            return comando;
        }

        /// <summary>
        /// Runs the SQL text as given, with no parameters. Unlike the overload below, it does not
        /// clear _ErroSQL first, so an earlier error stays visible after this call succeeds.
        /// </summary>
        public void Inserir(string comandoSQL, Empresa empresa)
        {
            try
            {
                OdbcCommand insert = new OdbcCommand(comandoSQL, this._dbConnection);
                insert.ExecuteNonQuery();
                insert.Dispose();
            }
            catch (Exception e)
            {
                _ErroSQL = "Erro ao inserir registro! \nCódigo :" + e.HResult + "\nMensagem : " + e.Message;
                var log = new JRLogController(empresa);
                log.EnviarErro(_ErroSQL);
            }
        }

        public void Inserir(string comandoSQL, Empresa empresa, params object[] parametros)
        {
            _ErroSQL = null;
            try
            {
                OdbcCommand insert = CriarComando(comandoSQL, parametros);
                insert.ExecuteNonQuery();
                insert.Dispose();
            }
            catch (Exception e)
            {
                _ErroSQL = "Erro ao inserir registro! \nCódigo :" + e.HResult + "\nMensagem : " + e.Message;
                var log = new JRLogController(empresa);
                log.EnviarErro(_ErroSQL);
            }
        }

        /// <summary>
        /// Returns an open reader on the shared connection and does not dispose the command. On
        /// failure it records _ErroSQL and returns null, so callers must check before calling Read.
        /// It does not clear _ErroSQL.
        /// </summary>
        public OdbcDataReader Selecao(string query)
        {
            try
            {
                OdbcCommand comando = new OdbcCommand(query, this._dbConnection);
                return comando.ExecuteReader();
            }
            catch (Exception e)
            {
                _ErroSQL = "Erro ao selecionar registro! \nCódigo :" + e.HResult + "\nMensagem : " + e.Message;
            }
            return null;
        }

        /// <summary>
        /// Loads every row into a DataTable, so the reader is fully consumed before the method
        /// returns; returns null with _ErroSQL set on failure.
        /// </summary>
        public DataTable SelecaoDeRegistros(string query)
        {
            try
            {
                var linhasRetornadas = new DataTable();
                OdbcCommand comando = new OdbcCommand(query, this._dbConnection);
                linhasRetornadas.Load(comando.ExecuteReader());
                return linhasRetornadas;
            }
            catch (Exception e)
            {
                _ErroSQL = "Erro ao selecionar registro! \nCódigo :" + e.HResult + "\nMensagem : " + e.Message;
            }
            return null;
        }

        public DataTable SelecaoDeRegistros(string query, params object[] parametros)
        {
            try
            {
                var linhasRetornadas = new DataTable();
                OdbcCommand comando = CriarComando(query, parametros);
                linhasRetornadas.Load(comando.ExecuteReader());
                return linhasRetornadas;
            }
            catch (Exception e)
            {
                _ErroSQL = "Erro ao selecionar registro! \nCódigo :" + e.HResult + "\nMensagem : " + e.Message;
            }
            return null;
        }

        public void Atualizar(string comandoSQL, Empresa empresa)
        {
            try
            {
                OdbcCommand insert = new OdbcCommand(comandoSQL, this._dbConnection);
                insert.ExecuteNonQuery();
                insert.Dispose();
            }
            catch (Exception e)
            {
                _ErroSQL = "Erro ao inserir registro! \nCódigo :" + e.HResult + "\nMensagem : " + e.Message;
                var log = new JRLogController(empresa);
                log.EnviarErro(_ErroSQL);
            }
        }

        public void Atualizar(string comandoSQL, Empresa empresa, params object[] parametros)
        {
            _ErroSQL = null;
            try
            {
                OdbcCommand insert = CriarComando(comandoSQL, parametros);
                insert.ExecuteNonQuery();
                insert.Dispose();
            }
            catch (Exception e)
            {
                _ErroSQL = "Erro ao inserir registro! \nCódigo :" + e.HResult + "\nMensagem : " + e.Message;
                var log = new JRLogController(empresa);
                log.EnviarErro(_ErroSQL);
            }
        }
    }
}
