/*
 * Holds one saved label layout: its name, a GUID, an active flag, dates, the paper sheet, and the
 * label with its elements. The DataRow constructor reads the header, paper and label sizes from
 * one row and leaves the element list empty for the caller to fill. Pixel sums of start position,
 * size and margins give the next label's offset. Clonar deep-copies paper and label so that a copy
 * can be edited on its own.
 */
using System;
using System.Data;
using JR_EtiquetaPersonalizada.Util;

namespace JR_EtiquetaPersonalizada.Dominio.Entidades
{
    public class CadastroDeEtiquetaPersonalizada
    {
        public string Nome { get; set; } = string.Empty;
        public string GUID { get; set; } = Guid.NewGuid().ToString();
        public bool Ativo { get; set; } = true;
        public DateTime DataCriacao { get; set; } = DateTime.Now;
        public DateTime DataModificacao { get; set; } = DateTime.Now;
        public EtiquetaPapel Papel { get; set; } = new EtiquetaPapel();
        public EtiquetaEntidade Etiqueta { get; set; } = new EtiquetaEntidade();

        public CadastroDeEtiquetaPersonalizada()
        {

        }

        public CadastroDeEtiquetaPersonalizada(DataRow row)
        {
            // Convert.ToInt32, ToBoolean and ToDateTime throw on DBNull, so these columns must
            // hold values; string.Format turns a DBNull text column into an empty string.
            Id = Convert.ToInt32(row["id"]);
            Nome = string.Format("{0}",row["Nome"]);
            GUID = string.Format("{0}", row["GUID"]);
            Ativo = Convert.ToBoolean(row["Ativo"]);
            DataCriacao = Convert.ToDateTime(row["DataCriacao"]);
            DataModificacao = Convert.ToDateTime(row["DataModificacao"]);
            Papel = new EtiquetaPapel(row);
            Etiqueta = new EtiquetaEntidade(row);
        }

        public CadastroDeEtiquetaPersonalizada(string nome)
        {
            Nome = nome;
        }

        public int Id { get; set; }
        public bool Selecionado { get; set; }
        /// <summary>
        /// Vertical comes from the height sum and horizontal from the width sum, each converted
        /// from pixels to twips; a new object is built on every read.
        /// </summary>
        public EtiquetaPosicao PosicaoProximaEtiqueta => new EtiquetaPosicao(UtilConverterValores.ConverterPixelParaTwips(ObterAlturaTotal()),
            UtilConverterValores.ConverterPixelParaTwips(ObterLarguraTotal()));
        /// <summary>
        /// A plain flag, false by default: the save writes an insert only when it is true, and
        /// otherwise an update matched by GUID.
        /// </summary>
        public bool EhNovo { get; set; }

        /// <summary>
        /// Example: a start of 10 px, a height of 100 px and bottom and top margins of 5 px each
        /// give 120 px.
        /// </summary>
        public int ObterAlturaTotal() => Papel.PosicaoInicial.Vertical.Pixels + Etiqueta.Altura.Pixels 
            + Etiqueta.Margem.Baixo.Pixels + Etiqueta.Margem.Cima.Pixels;

        public int ObterLarguraTotal() => Papel.PosicaoInicial.Horizontal.Pixels + Etiqueta.Largura.Pixels 
            + Etiqueta.Margem.Direita.Pixels + Etiqueta.Margem.Esquerda.Pixels;

        public CadastroDeEtiquetaPersonalizada Clonar() 
        {
            var clone = (CadastroDeEtiquetaPersonalizada)this.MemberwiseClone();

            clone.Papel = this.Papel.Clonar();
            clone.Etiqueta = this.Etiqueta.Clonar();

            return clone;
        }
    }
}
