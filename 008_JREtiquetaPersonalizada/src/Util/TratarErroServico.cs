/*
 * Exposes TratarErro as an extension on any exception, passing it to one shared handler built from
 * the entry assembly's name and version.
 */
using System;
using UtilTratarErros.Dominio.Entidades;
using UtilTratarErros.Servico;

namespace JR_EtiquetaPersonalizada.Util
{
    public static class TratarErroServico
    {
        private readonly static UtilTratarErrosServico _servico = new UtilTratarErrosServico(
            new DadosDoAplicativo(System.Reflection.Assembly.GetEntryAssembly().GetName().Name, System.Reflection.Assembly.GetEntryAssembly().GetName().Version.ToString()));

        public static void TratarErro(this Exception ex) =>
            _servico.TratarException(ex);
    }
}
