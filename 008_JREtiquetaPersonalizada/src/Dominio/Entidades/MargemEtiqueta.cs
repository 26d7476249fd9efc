/*
 * Holds the four margins of a label in twips, read from the MargemEsquerda, MargemCima,
 * MargemDireita and MargemBaixo columns, and turns them into a WPF Thickness for display.
 */
using System;
using System.Data;
using System.Windows;

namespace JR_EtiquetaPersonalizada.Dominio.Entidades
{
    public class MargemEtiqueta
    {
        public Posicao Esquerda { get; set; } = new Posicao();
        public Posicao Cima { get; set; } = new Posicao();
        public Posicao Direita { get; set; } = new Posicao();
        public Posicao Baixo { get; set; } = new Posicao();

        public MargemEtiqueta()
        {

        }

        public MargemEtiqueta(DataRow row) {
            Esquerda = new Posicao(Convert.ToInt32(row["MargemEsquerda"]));
            Cima = new Posicao(Convert.ToInt32(row["MargemCima"]));
            Direita = new Posicao(Convert.ToInt32(row["MargemDireita"]));
            Baixo = new Posicao(Convert.ToInt32(row["MargemBaixo"]));
        }

        public Thickness ObterMargemParaExibicao()
        {
            // Thickness takes left, top, right and bottom, the same order in which Esquerda, Cima,
            // Direita and Baixo are passed; each value is in pixels.
            return new Thickness(Esquerda.Pixels, Cima.Pixels, Direita.Pixels, Baixo.Pixels);
        }

        public MargemEtiqueta Clonar() {
            // Each side gets its own copy, so margins edited on a clone leave the original
            // unchanged.
            var clone = (MargemEtiqueta)this.MemberwiseClone();

            clone.Esquerda = this.Esquerda.Clonar();
            clone.Cima = this.Cima.Clonar();
            clone.Direita = this.Direita.Clonar();
            clone.Baixo = this.Baixo.Clonar();

            return clone;
        }
    }
}
