/*
 * Sets ultimoEventocodigo of the Manifestonfe row with the given key to the enum's integer value,
 * passing the key as a parameter; it returns true whatever Banco reports.
 */
using WebServiceNFe.Compartilhado;
using WebServiceNFe.Dominio.Enum;
using WebServiceNFe.Dominio;

namespace WebServiceNFe.Repositorio
{
    public class EventoRepositorio
    {
        private readonly Banco _bancoDeDados;
        private readonly Empresa _empresa;
        public bool SalvarEventoUltimoEvento(string chave, ETipoEvento evento)
        {
            string sql = "" +
                         "UPDATE Manifestonfe SET " +
                         " ultimoEventocodigo = " + ((int)evento).ToString() +
                         " WHERE chave = ?";

            _bancoDeDados.Atualizar(sql, _empresa, chave);
            return true;
        }
    }
}
