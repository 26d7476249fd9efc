/*
 * Describes the printing sheet: the paper size, how many label columns and rows fit on it, and the
 * start and maximum positions in twips. It is built either from the label table's row or from
 * explicit values. Clonar copies both positions so the copy can change on its own.
 */
using System;
using System.Data;
using JR_EtiquetaPersonalizada.Dominio.Enumeraveis;
using JR_EtiquetaPersonalizada.Util;

namespace JR_EtiquetaPersonalizada.Dominio.Entidades
{
    public class EtiquetaPapel
    {
        public int QuantidadeDeColunas { get; set; } = 1;
        public int QuantidadeDeLinhas { get; set; } = 1;
        /// <summary>
        /// With private setters, only the constructors and Clonar replace these positions; the
        /// Posicao values inside can still change through their Pixels or Centimetros setters.
        /// </summary>
        public EtiquetaPosicao PosicaoInicial { get; private set; } = new EtiquetaPosicao();
        /// <summary>
        /// When nothing else is given, the maximum defaults to 1000 twips on each axis.
        /// </summary>
        public EtiquetaPosicao PosicaoMaxima { get; private set; } = new EtiquetaPosicao(1000, 1000);

        public EtiquetaPapel()
        {

        }

        public EtiquetaPapel(DataRow row)
        {
            // Parsed with ignoreCase, so any casing of a member name is accepted; an unknown name
            // throws ArgumentException.
            Tamanho = (EnumTamanhoDePapelDeEtiqueta)Enum.Parse(typeof(EnumTamanhoDePapelDeEtiqueta), string.Format("{0}", row["Tamanho"]), true);
            QuantidadeDeColunas = Convert.ToInt32(row["QuantidadeDeColunas"]);
            QuantidadeDeLinhas = Convert.ToInt32(row["QuantidadeDeLinhas"]);
            PosicaoInicial = new EtiquetaPosicao(Convert.ToInt32(row["PosicaoInicial_Vertical"]), Convert.ToInt32(row["PosicaoInicial_Horizontal"]));
            PosicaoMaxima = new EtiquetaPosicao(Convert.ToInt32(row["PosicaoMaxima_Vertical"]), Convert.ToInt32(row["PosicaoMaxima_Horizontal"]));
        }

        public EtiquetaPapel(EnumTamanhoDePapelDeEtiqueta tamanho, int quantidadeDeColunas, int quantidadeDeLinhas, EtiquetaPosicao posicaoInicial, EtiquetaPosicao posicaoProximaEtiqueta, 
            EtiquetaPosicao posicaoMaxima)
        {
            Tamanho = tamanho;
            QuantidadeDeColunas = quantidadeDeColunas;
            QuantidadeDeLinhas = quantidadeDeLinhas;
            // The position objects passed in are stored as they are, not copied.
            PosicaoInicial = posicaoInicial;
            PosicaoMaxima = posicaoMaxima;
        }

        public EnumTamanhoDePapelDeEtiqueta Tamanho { get; set; }

        /// <summary>
        /// Returns the sheet height in millimetres: 297 for A4. Any other size falls to 279.
        /// </summary>
        public int ObterAlturaDoPapel()
        {
            switch (Tamanho)
            {
                case EnumTamanhoDePapelDeEtiqueta.A4: return 297;
                default: return 279;
            }
        }

        /// <summary>
        /// Returns the width in millimetres: 210 for A4; every other size gives 216, a portrait
        /// sheet like A4.
        /// </summary>
        public int ObterLarguraDoPapel()
        {
            switch (Tamanho)
            {
                case EnumTamanhoDePapelDeEtiqueta.A4: return 210;
                default: return 216;
            }
        }

        public EtiquetaPapel Clonar()
        {
            // MemberwiseClone already copies Tamanho and the counts, so only the two position
            // objects need fresh copies.
            var clone = (EtiquetaPapel)this.MemberwiseClone();

            clone.PosicaoInicial = this.PosicaoInicial.Clonar();
            clone.PosicaoMaxima = this.PosicaoMaxima.Clonar();

            return clone;
        }
    }
}
