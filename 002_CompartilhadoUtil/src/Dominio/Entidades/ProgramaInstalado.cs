/*
 * Holds a program's name and installed version with value equality, so two instances with the same
 * name and version compare equal and hash alike.
 */
using System;

namespace Compartilhado.Dominio.Entidades
{
    /// <summary>
    /// Programa encontrado no registro do Windows; comparado por valor (nome e versão).
    /// </summary>
    public class ProgramaInstalado : IEquatable<ProgramaInstalado>
    {
        public string Nome { get; private set; }
        public string VersaoInstalada { get; private set; }

        public ProgramaInstalado(string nome, string versao)
        {
            Nome = nome;
            VersaoInstalada = versao;
        }

        public bool Equals(ProgramaInstalado outro) => outro != null && Nome == outro.Nome && VersaoInstalada == outro.VersaoInstalada;

        public override bool Equals(object obj) => Equals(obj as ProgramaInstalado);

        /// <summary>
        /// A null name or version hashes as the empty string, and the 397 multiplier weights the
        /// name apart from the version.
        /// </summary>
        public override int GetHashCode() => ((Nome ?? "").GetHashCode() * 397) ^ (VersaoInstalada ?? "").GetHashCode();
    }
}
