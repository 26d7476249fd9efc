/*
 * Defines two paper sizes; with no explicit numbers, A4 is 0 and LETTER is 1.
 */
namespace JR_EtiquetaPersonalizada.Dominio.Enumeraveis
{
    public enum EnumTamanhoDePapelDeEtiqueta
    {
        A4,
        LETTER
    }
}
