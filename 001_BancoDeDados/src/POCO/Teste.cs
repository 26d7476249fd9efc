/*
 * Declares an empty internal class with no members, visible only within its own assembly.
 */
namespace BancoDeDados.POCO
{
  internal class Teste
  {
  }
}
