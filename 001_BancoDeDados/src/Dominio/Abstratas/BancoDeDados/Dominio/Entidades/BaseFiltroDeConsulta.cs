/*
 * Builds SQL text fragments for query filters. It makes a WHERE clause from condition strings,
 * word-by-word LIKE conditions on one column, and a limit/offset suffix for subclasses to combine.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BancoDeDados.Dominio.Abstratas.BancoDeDados.Dominio.Entidades
{
    public abstract class BaseFiltroDeConsulta
    {
        protected static string MontarWhereComListaDeParametros(List<string> parametros, bool ehComAnd)
        {
            // Blank or whitespace entries are dropped before joining, so ["a=1", "", "b=2"] with
            // ehComAnd true gives "a=1 and b=2".
            string paramentrosUnidosComAnd = String.Join(ehComAnd ? " and " : " or ", parametros.Where(x => !String.IsNullOrWhiteSpace(x)).ToList());

            // When nothing is left, an empty string is returned so no WHERE keyword is added.
            return !String.IsNullOrWhiteSpace(paramentrosUnidosComAnd) ? " Where " + paramentrosUnidosComAnd : "";
        }

        protected static string GetTextoSeparadoPesquisa(string campoParaPesquisar, string texto)
        {
            List<string> listaTexto = new List<string>();

            foreach (string item in texto.Split())
            {
                string itemSeguro = item.Replace("\\", "\\\\").Replace("'", "''");
                // For "ana souza" on column nome, this yields two LIKE conditions, one per word,
                // joined with and. Quotes and backslashes in each word are doubled first.
                listaTexto.Add(" " + campoParaPesquisar + " like '%" + itemSeguro + "%' ");
            }
            return String.Join(" and ", listaTexto);
        }

        public static string Paginacao(int limit, int skip)
        {
            return String.Format("limit {0} offset {1}", limit, skip);
        }
    }
}
