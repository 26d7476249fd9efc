namespace WebServiceNFe.Dominio.Enum
{
    /// <summary>
    /// Ambiente do webservice; o valor inteiro vai no tpAmb das mensagens.
    /// </summary>
    public enum EAmiente
    {
        Producao = 1,
        Homologacao = 2
    }
}
