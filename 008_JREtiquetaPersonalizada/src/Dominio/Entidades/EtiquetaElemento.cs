/*
 * Describes one item placed on a label (its type, position, font, size and line-wrap flag) and
 * ties it to its label through the label's GUID. Items come from a database row, where positions
 * and sizes are stored in twips, or are created blank for a given type and label GUID. Clonar
 * gives a copy whose position and size objects are separate from the original's.
 */
using System;
using System.Data;
using JR_EtiquetaPersonalizada.Dominio.Enumeraveis;
using System.Windows.Controls;

namespace JR_EtiquetaPersonalizada.Dominio.Entidades
{
    public class EtiquetaElemento
    {
        public string EtiquetapersonalizadaGUID { get; set; } = string.Empty;
        public bool Ativo { get; set; } = true;
        public EtiquetaPosicao Posicao { get; set; } = new EtiquetaPosicao();
        public string NomeDaFonte { get; set; } = "Arial";
        public int TamanhoDaFonte { get; set; } = 10;
        /// <summary>
        /// These defaults are set through Centimetros, so what is stored is whatever number of
        /// twips 2 cm, and 5 cm below, convert to.
        /// </summary>
        public Posicao Altura { get; set; } = new Posicao() { Centimetros = 2 };
        public Posicao Largura { get; set; } = new Posicao() { Centimetros = 5 };

        public EtiquetaElemento()
        {

        }

        public EtiquetaElemento(DataRow row) {

            Id = Convert.ToInt32(row["Id"]);

            // Enum.Parse is called here without ignoreCase, so the stored text must match a member
            // name exactly or an ArgumentException is thrown.
            Tipo = (EnumTipoDeElementoDeEtiqueta)Enum.Parse(typeof(EnumTipoDeElementoDeEtiqueta), string.Format("{0}", row["Tipo"]));

            Ativo = Convert.ToBoolean(row["Ativo"]);

            EtiquetapersonalizadaGUID = string.Format("{0}", row["Etiquetapersonalizada_GUID"]);

            HabilitadoQuebraDeLinha = Convert.ToBoolean(row["HabilitadoQuebraDeLinha"]);

            Posicao = new EtiquetaPosicao(Convert.ToInt32(row["Posicao_Vertical"]), Convert.ToInt32(row["Posicao_Horizontal"]));

            NomeDaFonte = string.Format("{0}", row["NomeDaFonte"]);

            TamanhoDaFonte = Convert.ToInt32(row["TamanhoDaFonte"]);

            Altura = new Posicao(Convert.ToInt32(row["Altura"]));

            Largura = new Posicao(Convert.ToInt32(row["Largura"]));
        }

        public EtiquetaElemento(EnumTipoDeElementoDeEtiqueta tipo, string etiquetapersonalizadaGUID)
        {
            Tipo = tipo;
            EtiquetapersonalizadaGUID = etiquetapersonalizadaGUID;
        }

        public int Id { get; set; }
        public EnumTipoDeElementoDeEtiqueta Tipo { get; set; }
        public bool HabilitadoQuebraDeLinha { get; set; }

        public bool EhCodigoDeBarras => Tipo == EnumTipoDeElementoDeEtiqueta.Código_De_Barras;

        /// <summary>
        /// Of the constructors, only the DataRow one sets Id, so this is true for any element not
        /// read from the database unless a caller assigns Id.
        /// </summary>
        public bool EhNovo() => Id.Equals(0);

        public bool EstahExpandido { get; set; }

        public bool EhTemporario { get; set; }

        public EtiquetaElemento Clonar()
        {
            // MemberwiseClone keeps the runtime type and copies Id, Tipo, the flags and the font;
            // the three Posicao objects are then replaced by copies.
            var clone = (EtiquetaElemento)MemberwiseClone();

            clone.Posicao = this.Posicao.Clonar();
            clone.Altura = this.Altura.Clonar();
            clone.Largura = this.Largura.Clonar();

            return clone;
        }
    }
}
