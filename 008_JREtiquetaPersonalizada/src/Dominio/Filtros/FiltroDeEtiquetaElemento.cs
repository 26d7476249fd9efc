/*
 * Carries the optional criteria for listing label records: a status and a name, either of which
 * may be left out.
 */
using JR_EtiquetaPersonalizada.Dominio.Enumeraveis;

namespace JR_EtiquetaPersonalizada.Dominio.Filtros
{
    public class FiltroDeEtiquetaElemento
    {
        public FiltroDeEtiquetaElemento()
        {

        }

        public FiltroDeEtiquetaElemento(EnumEstatusDoCadastro estatus, string nome)
        {
            Estatus = estatus;
            Nome = nome;
        }

        public FiltroDeEtiquetaElemento(EnumEstatusDoCadastro estatus)
        {
            Estatus = estatus;
        }

        public EnumEstatusDoCadastro Estatus { get; private set; }

        public bool EhParaFiltrarPorNome()
        {
            // A null, empty or whitespace-only name turns name filtering off.
            return !string.IsNullOrWhiteSpace(Nome);
        }

        public bool EhParaFiltrarPorEstatus()
        {
            return Estatus != EnumEstatusDoCadastro.Todos;
        }

        public string Nome { get; private set; }
    }
}
