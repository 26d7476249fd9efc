/*
 * Exception type that UtilTratarErrosServico only logs to its sinks, without showing a message.
 */
using System;

namespace UtilTratarErros.Dominio.Entidades
{
    public class SomenteGravarException : Exception
    {
        public SomenteGravarException(string message) : base(message) {}
    }
}
