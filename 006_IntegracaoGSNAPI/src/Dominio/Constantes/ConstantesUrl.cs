/*
 * Declares an empty public class that holds no constants or other members.
 */
namespace IntegracaoGSNAPI.Dominio.Constantes
{
    public class ConstantesUrl
    {
    }
}
