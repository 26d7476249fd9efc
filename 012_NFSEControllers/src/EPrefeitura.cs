namespace NFSE.Controllers
{
    /// <summary>City halls served by Publica; the value is the address index in ServerController.</summary>
    public enum EPrefeitura
    {
        Itajai = 6
    }
}
