/*
 * Base for classes that hold a database connection, received through the constructor and kept for
 * subclasses.
 */
using BancoDeDados.Dominio.Interfaces;

namespace BancoDeDados.Dominio.Entidades
{
    public abstract class BaseInfraODBC
    {
        protected IConexaoBancoDeDados _conexaoBanco;

        public BaseInfraODBC(IConexaoBancoDeDados conexaoBanco)
        {
            _conexaoBanco = conexaoBanco;
        }
    }
}
