using System;
using BancoDeDados.Interfaces;
using System.Data;
using System.Data.Odbc;

namespace BancoDeDados.Base
{
  /// <summary>
  /// gerencia conexção entre c# e MYSql
  /// </summary>
  public class Banco
  {
    /// <summary>
    /// Armazena a conexão com o MYSql
    /// </summary>
    protected OdbcConnection _dbConnection = new OdbcConnection();
    /// <summary>
    /// Holds only the latest error message; successful calls never clear it, so an old message can
    /// remain.
    /// </summary>
    public  string _Erro { get; protected set; }

    //SQLAccess atributes
    protected OdbcCommand _select = new OdbcCommand();
    protected OdbcDataReader _odbcDataReader;

    /// <summary>
    /// Only stores the connection string; the connection is opened later by Conexao_Abre.
    /// </summary>
    public void Conexao(string pConexao)
    {
      _dbConnection.ConnectionString = pConexao;
    }

    /// <summary>
    /// Abertura do aplicativo com o arquivo de banco de dados MYSql
    /// </summary>
    public bool Conexao_Abre()
    {
      try
      {
        // Opens only when fully Closed; in any other state it returns true without opening.
        if (_dbConnection.State == System.Data.ConnectionState.Closed)
          _dbConnection.Open();
        return true;
      }
      catch (Exception any)
      {
         // Errors are reported through the return value and _Erro, never thrown.
         _Erro = any.Message;
        return false;
      }
    }

		/// <summary>
    /// Fecha conexao com o MYSql
    /// </summary>
		public bool Conexao_Fecha()
    {
      try
      {
        // Close on an already closed connection does not throw, so repeated calls return true.
        _dbConnection.Close();
        return true;
      }
      catch (Exception any)
      {
        _Erro = any.Message;
        return false; 
      }
    } 

    #region SQLAccess

    /// <summary>
    /// Retorna uma lista de strings referente aos registros presentes no mysql de acordo 
    /// com a query passasda pelo usuário.
    /// Caso ocorra alguma exceção, a mesma será repassada para a camada superior onde será tratada.
    /// </summary>
    /// <param name="query">Passada pelo usuário para efetuar a pesquisa</param>
    /// <returns></returns>
    public OdbcDataReader Selecao(string query)
    {
      try
      {
        // The reader is returned open and the command is not disposed; the caller must close the
        // reader before running another command on this connection.
        OdbcCommand viewData = new OdbcCommand(query, _dbConnection);
        return viewData.ExecuteReader();
      }
      catch (Exception any)
      {
        // On failure the connection is closed before rethrowing, so the caller must reopen it
        // before the next query.
        _dbConnection.Close();
        throw new Exception("Erro ao selecionar registros. \nMotivo: " + any.Message);
      }
    }

		/// <summary>
		/// Retorna uma lista de strings referente aos registros presentes no mysql 
		/// de acordo com a query passada pelo usuário.
		/// Caso ocorra alguma exceção, a mesma será repassada para a camada superior 
		/// onde será tratada.
		/// </summary>
    /// <param name="query">Passada pelo usuário para efetuar a pesquisa</param> 
    /// <returns></returns>
    public DataTable SelecaoPorDataTable(string query)
    {
      try
      {
        OdbcCommand viewData = new OdbcCommand(query, _dbConnection);
        DataTable Tabela = new DataTable();
        // Load consumes and closes the reader, so the connection is free again after return.
        Tabela.Load(viewData.ExecuteReader());
        return Tabela;
      }
      catch (Exception any)
      {
        _dbConnection.Close();
        throw new Exception("Erro ao selecionar registros. \nMotivo: " + any.Message);
      }
    }    

    /// <summary>
    /// Retorna o ultimo ID inserido na tabela 
    /// </summary>
    /// <returns></returns>
    public int UltimoID()
    { 
      try
      {
        // LAST_INSERT_ID is per connection, so this must run on the same open connection right
        // after the insert.
        OdbcCommand viewData = new OdbcCommand("Select Last_Insert_Id() as UltimoIDLocal", _dbConnection);
        OdbcDataReader dataReader = viewData.ExecuteReader();
        // Zero means no row or an error, and cannot be told apart from a real zero id.
        if (!dataReader.Read())
          return 0;
        return dataReader.GetInt32(dataReader.GetOrdinal("UltimoIDLocal"));
      }
      catch (Exception any)
      {
        // An error here closes the connection but does not throw.
        _dbConnection.Close();
        _Erro = any.Message;
        return 0;
      }
    }

    /// <summary>
    /// Efetua uma atualização a tabela do arquivo bd do MYSql de acordo com o arquivo passado pelo BLL.
    /// </summary>
    /// <param name="query">Passada pelo BLL para efetuar a atualização</param>
    public void Atualiza(string query)
    {
      // Failures are swallowed into _Erro; the caller cannot tell success from failure except by
      // checking _Erro.
      try
      {
        OdbcCommand comando = new OdbcCommand(query, _dbConnection);
        comando.ExecuteNonQuery();
        // Dispose is skipped when ExecuteNonQuery throws.
        comando.Dispose();
      }
      catch (Exception any)
      {
        _Erro = any.Message;
      }
    }

    /// <summary>
    /// Efetua a inclusão de um novo arquivo no MYSql.
    /// </summary>
    /// <param name="query"></param>
    public bool Inserir(string query)
    {
      // Returns false on failure, leaving the connection open, unlike the selection methods.
      try
      {
        OdbcCommand IncluiLinha = new OdbcCommand(query, _dbConnection);
        IncluiLinha.ExecuteNonQuery();
        IncluiLinha.Dispose();

        return true;
      }
      catch (Exception any)
      {
        _Erro = any.Message;
        return false;
      }
    }

		#endregion
	}
  

}
