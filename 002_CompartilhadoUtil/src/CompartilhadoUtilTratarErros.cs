/*
 * Extension methods send any exception to one shared error service, either for full handling or
 * only to be recorded.
 */
using System;
using System.Reflection;
using UtilTratarErros.Dominio.Entidades;
using UtilTratarErros.Servico;

namespace Compartilhado.Util
{
    public static class CompartilhadoUtilTratarErros
    {
        /// <summary>
        /// Created once for the class; it labels errors with the entry assembly's name and with its
        /// name followed by its version.
        /// </summary>
        static readonly UtilTratarErrosServico _servico = new UtilTratarErrosServico(new DadosDoAplicativo(Assembly.GetEntryAssembly().GetName().Name,$"{Assembly.GetEntryAssembly().GetName().Name} {Assembly.GetEntryAssembly().GetName().Version}"));

        public static void TratarErro(this Exception erro) => _servico.TratarException(erro);

        public static void ApenasGravarErro(this Exception erro) => _servico.SomenteGravarErro(erro);

    }
}
