using System;

namespace JR_EtiquetaPersonalizada.Util
{
    public static class UtilConverterValores
    {
        /// <summary>
        /// 15 twips per pixel; for example, 10 px becomes 150 twips.
        /// </summary>
        private const int TaxaDeConversaoDeTwipsParaPixels = 15;

        /// <summary>
        /// 567 twips per centimetre; for example, 2.5 cm becomes 1417.5, which Convert.ToInt32
        /// rounds to even, giving 1418.
        /// </summary>
        private readonly static decimal TaxaDeConversaoDeTwipsParaCentimetros = 567;

        /// <summary>
        /// Converte valores de Pixel para Twips
        /// </summary>
        /// <param name="pixel"></param>
        /// <returns>Valor em Twips</returns>
        public static int ConverterPixelParaTwips(this int pixel) =>
            pixel * TaxaDeConversaoDeTwipsParaPixels;

        /// <summary>
        /// Converte valores de Twips para Pixel 
        /// </summary>
        /// <param name="twips"></param>
        /// <returns>Valor em Pixel</returns>
        public static int ConverterTwipsParaPixel(this int twips) =>
            Convert.ToInt32(Math.Round(Convert.ToDecimal(twips) / TaxaDeConversaoDeTwipsParaPixels, decimals: 0));


        /// <summary>
        /// Converte valores de centímetros para Twips
        /// </summary>
        /// <param name="centimetros"></param>
        /// <returns>valor em Twips</returns>
        public static int ConverterCentimetrosParaTwips(this decimal centimetros) =>
            Convert.ToInt32(centimetros * TaxaDeConversaoDeTwipsParaCentimetros);

        /// <summary>
        /// Converte valores de Twips para centímetros 
        /// </summary>
        /// <param name="twips"></param>
        /// <returns>valor em centímetros</returns>
        public static decimal ConverterTwipsParaCentimetros(this int twips) =>
            Math.Round(twips / TaxaDeConversaoDeTwipsParaCentimetros, decimals: 2);
    }
}
