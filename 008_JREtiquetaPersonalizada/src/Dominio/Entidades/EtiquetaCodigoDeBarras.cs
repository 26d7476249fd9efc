/*
 * Label element type that adds no members; its two constructors just pass their arguments to
 * EtiquetaElemento.
 */
using JR_EtiquetaPersonalizada.Dominio.Enumeraveis;
using System.Data;

namespace JR_EtiquetaPersonalizada.Dominio.Entidades
{
    public class EtiquetaCodigoDeBarras : EtiquetaElemento
    {
        public EtiquetaCodigoDeBarras(EnumTipoDeElementoDeEtiqueta tipo, string guid) : base(tipo, guid)
        {
        }
        /// <summary>
        /// The row goes unchanged to the base constructor.
        /// </summary>
        public EtiquetaCodigoDeBarras(DataRow row) : base(row)
        {
        }
    }
}
