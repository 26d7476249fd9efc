/*
 * Parses free-form version text into System.Version. Each letter becomes its character code as a
 * separate component, missing parts are filled with zero, and null or empty text gives null.
 */
using Compartilhado.Servicos;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Compartilhado.Util
{
    public static class UtilTratarTexto
    {
        public static Version ConverterTextoParaVersao(this string texto)
        {
            if (!string.IsNullOrEmpty(texto))
            {
                string tratado = texto.ToUpper();
                // Example: "1.2b" is upper-cased to "1.2B", rewritten as "1.2.66" and gives
                // version 1.2.66.0. Any components after the fourth are ignored.
                int[] versao = ConverterLetraNaVersao(tratado).Split('.').Select(x => ConverterNumeroDeVersao(x)).ToArray();
                return new Version(ObterNumeroDaVersao(versao, 0), ObterNumeroDaVersao(versao, 1), ObterNumeroDaVersao(versao, 2), ObterNumeroDaVersao(versao, 3));
            }
            return null;
        }

        private static int ConverterNumeroDeVersao(string numero)
        {
            string tratado = "";
            foreach(var letra in numero)
            {
                tratado += char.IsNumber(letra) ? letra.ToString() : char.GetNumericValue(letra).ToString();
            }
            return Convert.ToInt32(tratado);
        }

        private static string ConverterLetraNaVersao(string texto)
        {
            string tratado = "";
            if (texto.Where(x=>char.IsLetter(x)).Count().Equals(0)) return texto;

            string atualizar = texto.Replace(" ", "");
            for(int i=0;i< atualizar.Length;i++)
            {
                var letra = atualizar[i];
                tratado += char.IsLetter(letra) ?  $".{(int)letra}." : $"{letra}";
            }

            // Two letters in a row leave doubled dots, which collapse to one. Leading and trailing
            // dots are removed, so Split yields no empty parts. Example: "AB" becomes "65.66".
            tratado = tratado.Replace("..", ".").TrimStart('.');
            return tratado.Substring(tratado.Length-1) == "." ? tratado.Remove(tratado.Length-1) : tratado;
        }

        private static int ObterNumeroDaVersao(this int[] array, int indice)
        {
            return array.Count() > indice ? array[indice] : 0;
        }

    }
}
