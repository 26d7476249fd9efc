/*
 * Installer kinds: MSI packages run through msiexec, and EXE ones run directly.
 */
namespace Compartilhado.Dominio.Enumeraveis
{
    public enum TipoInstalacao
    {
        MSI,
        EXE
    }
}
