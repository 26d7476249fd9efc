/*
 * Empty internal class with only a parameterless constructor.
 */
namespace JREnvioEmail.Dominio.Interfaces
{
    internal class ClasseTe
    {
        public ClasseTe()
        {
        }
    }
}
