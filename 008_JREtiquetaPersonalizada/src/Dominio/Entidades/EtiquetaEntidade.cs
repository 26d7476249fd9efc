using System;
using System.Collections.Generic;
using System.Data;

namespace JR_EtiquetaPersonalizada.Dominio.Entidades
{
    /// <summary>
    /// Size, margins and element list of a single label on the sheet.
    /// </summary>
    public class EtiquetaEntidade
    {
        public Posicao Altura { get; set; } = new Posicao();
        public Posicao Largura { get; set; } = new Posicao();
        public MargemEtiqueta Margem { get; set; } = new MargemEtiqueta();
        public List<EtiquetaElemento> Elementos { get; set; } = new List<EtiquetaElemento>();

        public EtiquetaEntidade()
        {

        }

        public EtiquetaEntidade(Posicao altura, Posicao largura)
        {
            Altura = altura;
            Largura = largura;
        }

        /// <summary>
        /// Reads size and margins from the template row; elements are left empty and assigned later
        /// with DefinirElementos.
        /// </summary>
        public EtiquetaEntidade(DataRow row) {
            Altura = new Posicao(Convert.ToInt32(row["Altura"]));
            Largura = new Posicao(Convert.ToInt32(row["Largura"]));
            Margem = new MargemEtiqueta(row);
        }

        public void DefinirElementos(List<EtiquetaElemento> elementos)
        {
            Elementos = elementos;
        }

        /// <summary>
        /// Altura and Largura are copied, but Margem is still shared with the original, and the new
        /// list holds the same element objects, so editing an element through the clone changes the
        /// original too.
        /// </summary>
        public EtiquetaEntidade Clonar()
        {
            var clone = (EtiquetaEntidade)this.MemberwiseClone();

            clone.Altura = this.Altura.Clonar();
            clone.Largura = this.Largura.Clonar();
            clone.Elementos = new List<EtiquetaElemento>(this.Elementos);

            return clone;
        }
    }
}
