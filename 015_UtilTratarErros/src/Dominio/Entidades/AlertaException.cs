/*
 * Exception type that UtilTratarErrosServico only shows in a message box, without logging it.
 */
using System;

namespace UtilTratarErros.Dominio.Entidades
{
    public class AlertaException : ApplicationException
    {
        public AlertaException(string message) : base(message) 
        {
        }
    }
}
