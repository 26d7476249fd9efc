namespace JR_EtiquetaPersonalizada.Dominio.Enumeraveis
{
    /// <summary>
    /// Ativos is value 0, so an unset field of this type means Ativos.
    /// </summary>
    public enum EnumEstatusDoCadastro
    {
        Ativos,
        Desativados,
        Todos
    }
}
