/*
 * Possible states of a program, which ProgramaJR derives from a version comparison.
 */
namespace JRUtilitariosDeInstalacao.Dominio.Entidades
{
    public enum EnumStatusProgramaJR
    {
        Indefinido,
        Instalado,
        Atualizado,
        Desatualizado,
        Desinstalado
    }
}
