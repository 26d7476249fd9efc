/*
 * Stores one length as whole twips and exposes it as pixels and as centimetres through
 * UtilConverterValores, converting on every read and write.
 */
using JR_EtiquetaPersonalizada.Util;

namespace JR_EtiquetaPersonalizada.Dominio.Entidades
{
    public class Posicao
    {
        public Posicao()
        {
            Twips = 0;
        }

        public Posicao(int twip)
        {
            Twips = twip;
        }

        public int Pixels
        {
            get
            {
                return UtilConverterValores.ConverterTwipsParaPixel(Twips);
            }
            set
            {
                this.Twips = UtilConverterValores.ConverterPixelParaTwips(value);
            }
        }

        public decimal Centimetros
        {
            get
            {
                return UtilConverterValores.ConverterTwipsParaCentimetros(Twips);
            }
            set
            {
                // Twips is an int, so only whole twips of the converted centimetres are kept, and
                // reading back goes through the reverse conversion.
                this.Twips = UtilConverterValores.ConverterCentimetrosParaTwips(value);
            }
        }

        public int Twips { get; private set; }

        public Posicao Clonar()
        {
            // A shallow copy is enough because the only state is the int Twips.
            return (Posicao)this.MemberwiseClone();
        }
    }
}
