/*
 * Extension methods that hand an exception to one shared UtilTratarErrosServico, either to handle
 * it or only to record it.
 */
using System;
using UtilTratarErros.Dominio.Entidades;
using UtilTratarErros.Servico;

namespace JREnvioEmail.Util
{
    static class TratarErros
    {
        public static void TratarErro(this Exception erro) => _servico.TratarException(erro);
        public static void ApenasGravarErro(this Exception erro) => _servico.SomenteGravarErro(erro);

        /// <summary>
        /// Built once, when the class is first used, from the entry assembly's name plus a label
        /// made of that name followed by its version.
        /// </summary>
        internal static UtilTratarErrosServico _servico = 
            new UtilTratarErrosServico(
                new DadosDoAplicativo(
                    System.Reflection.Assembly.GetEntryAssembly().GetName().Name,
                    $@"{System.Reflection.Assembly.GetEntryAssembly().GetName().Name} {System.Reflection.Assembly.GetEntryAssembly().GetName().Version.ToString()}"),
                null);
    }
}
