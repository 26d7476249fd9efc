/*
 * Shared error constants: two ready-made RetornoErro values with fixed ids and alert flags, plus
 * two alert message texts.
 */
using UtilTratarErros.Dominio.Entidades;

namespace UtilTratarErros.Dominio.Constantes
{
    public class TabelaDeErros
    {
        public TabelaDeErros() { }

        /// <summary>
        /// These are static fields, so DataHora on these values records when the class was first
        /// initialized, not when they are used.
        /// </summary>
        public static RetornoErro Sucesso = new RetornoErro("Sucesso!", 1, false);
        public static RetornoErro OperacaoCancelada = new RetornoErro("Operação cancelada!", 2, true);
        public static string AlertaErroConexaoComBanco = "Falha em se comunicar com o Banco de Dados.";
        public static string AlertaErroConexaoComBancoErro = "Falha em se comunicar com o Banco de Dados. Erro:";
    }

}
