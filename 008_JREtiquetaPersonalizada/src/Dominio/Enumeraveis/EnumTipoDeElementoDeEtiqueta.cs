/*
 * Defines ten element kinds, numbered implicitly from 0 (Código) to 9 (Telefone), so reordering
 * members changes their numeric values.
 */
namespace JR_EtiquetaPersonalizada.Dominio.Enumeraveis
{
    public enum EnumTipoDeElementoDeEtiqueta
    {
        Código,
        Código_De_Barras,
        Descrição,
        Descrição_2,
        Preço,
        Preço_2,
        Razão_Social,
        Nome_Fantasia,
        Cidade,
        Telefone
    }
}
