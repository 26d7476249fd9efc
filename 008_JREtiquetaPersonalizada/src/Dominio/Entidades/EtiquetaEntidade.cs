/*
 * Describes the label's own size, its margins and the list of elements printed inside it. The
 * DataRow constructor reads size and margins from the label table's row but not the elements,
 * which are set afterwards through DefinirElementos.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace JR_EtiquetaPersonalizada.Dominio.Entidades
{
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
            // The given Posicao objects are stored, not copied, so later changes to them show up
            // here.
            Altura = altura;
            Largura = largura;
        }

        public EtiquetaEntidade(DataRow row) {
            Altura = new Posicao(Convert.ToInt32(row["Altura"]));
            Largura = new Posicao(Convert.ToInt32(row["Largura"]));
            Margem = new MargemEtiqueta(row);
        }

        public void DefinirElementos(List<EtiquetaElemento> elementos)
        {
            // Keeps the caller's list itself, so adding to that list afterwards changes this
            // label's elements too.
            Elementos = elementos;
        }

        /// <summary>
        /// Altura, Largura, Margem and each element are copied, so editing them through the clone
        /// leaves the original as it was.
        /// </summary>
        public EtiquetaEntidade Clonar()
        {
            var clone = (EtiquetaEntidade)this.MemberwiseClone();

            clone.Altura = this.Altura.Clonar();
            clone.Largura = this.Largura.Clonar();
            clone.Margem = this.Margem.Clonar();
            clone.Elementos = this.Elementos.ConvertAll(x => x.Clonar());

            return clone;
        }
    }
}
