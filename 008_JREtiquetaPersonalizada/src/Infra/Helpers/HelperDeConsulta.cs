/*
 * Turns a FiltroDeEtiquetaElemento into SQL conditions for the label table, and doubles single
 * quotes in text placed inside SQL literals.
 */
using BancoDeDados.Dominio.Abstratas.BancoDeDados.Dominio.Entidades;
using JR_EtiquetaPersonalizada.Dominio.Filtros;
using System.Collections.Generic;
using System.Linq;

namespace JR_EtiquetaPersonalizada.Infra.Helpers
{
    public static class HelpersDeConsulta
    {
        public static string ObterFiltroDeConsulta(this FiltroDeEtiquetaElemento filtro) => new HelperFiltroDeConsultaDeCadastroDeEtiqueta().ObterFiltroDeConsultaDeCadastroDeEtiqueta(filtro);

        /// <summary>
        /// Example: d'agua becomes d''agua, and a null string gives null.
        /// </summary>
        internal static string EscaparAspas(this string valor) => valor?.Replace("'", "''");
    }

    class HelperFiltroDeConsultaDeCadastroDeEtiqueta : BaseFiltroDeConsulta
    {
        public string ObterFiltroDeConsultaDeCadastroDeEtiqueta(FiltroDeEtiquetaElemento filtro)
        {
            List<string> consultas = new List<string>();

            if (filtro.EhParaFiltrarPorEstatus())
            {
                // Ativos gives Ativo= 1, and any other status that reaches this point gives Ativo=
                // 0.
                consultas.Add("Ativo= " + (filtro.Estatus == Dominio.Enumeraveis.EnumEstatusDoCadastro.Ativos ? "1" : "0"));
            }

            if (filtro.EhParaFiltrarPorNome())
            {
                // Each space-separated word becomes its own LIKE condition, so "fita azul" gives
                // '%fita%' and '%azul%'. Repeated spaces yield an empty word, whose '%%' pattern
                // matches any non-null name.
                var LPalavras = filtro.Nome.Split(' ');
                consultas.AddRange(LPalavras.Select(x => $"Nome like '%{x.EscaparAspas()}%' "));
            }

            return BaseFiltroDeConsulta.MontarWhereComListaDeParametros(consultas, true);
        }
    }
}
