using System;
using System.Data;
using BancoDeDados.Servico;
using Xunit;

// Tests share one MariaDB (scripts/db.sh): they insert the rows they need, under their own keys.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

static class Bd
{
    // Statements for the test's own rows, sent through the ODBC DSN the code uses.
    public static void Executa(string dsn, string sql)
    {
        new BancoDeDadosMySQLServico("DSN=" + dsn).Insert(sql);
    }

    public static DataTable Consulta(string dsn, string sql)
    {
        return new BancoDeDadosMySQLServico("DSN=" + dsn).Select(sql);
    }

    public static string Serie()
    {
        return "T" + Guid.NewGuid().ToString("N").Substring(0, 12).ToUpper();
    }
}
