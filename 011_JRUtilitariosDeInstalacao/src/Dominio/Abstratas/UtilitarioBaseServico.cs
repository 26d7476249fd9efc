/*
 * Base for per-program services. Subclasses report the installed version and supply the
 * IUtilitario objects for update, install and uninstall. Argumentos starts empty and holds the
 * arguments set through ProgramaJR.DefinirArgumentos.
 */
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using UtilTratarErros.Dominio.Entidades;

namespace JRUtilitariosDeInstalacao.Dominio.Abstratas
{
    public abstract class UtilitarioBaseServico : IUtilitarioServico
    {
        protected UtilitarioBaseServico()
        {
        }

        public string[] Argumentos { get; set; } = new string[] { };

        public abstract string ObterVersaoInstalada();

        public abstract IUtilitario ObterServicoAtualizacao();
        public abstract IUtilitario ObterServicoDesinstalacao();
        public abstract IUtilitario ObterServicoInstalacao();
    }

}
