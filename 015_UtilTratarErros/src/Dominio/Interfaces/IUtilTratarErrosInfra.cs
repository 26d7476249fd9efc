/*
 * Contract for a log sink; the service hands each LogDeErro it builds to every sink in its list.
 */
using UtilTratarErros.Dominio.Entidades;

namespace UtilTratarErros.Dominio.Interfaces
{
    internal interface IUtilTratarErrosInfra
    {
        void RegistrarLog(LogDeErro log);
    }
}
