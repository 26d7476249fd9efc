namespace Criptografia.Dominio.Interfaces
{
    /// <summary>
    /// Symmetric pair: text encrypted with CriptografarString must come back unchanged through
    /// DescriptografarString, since saved lines depend on it.
    /// </summary>
    public interface ICriptografiaService
    {
        /// <summary>
        /// Descriptografa uma string por simetria de bytes
        /// </summary>
        string DescriptografarString(string cryptedString);

        /// <summary>
        /// Transforma a string por simetria de bytes
        /// </summary>
        string CriptografarString(string bytes);
    }
}
