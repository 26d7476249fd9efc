/*
 * Contract for a program's service: the installed version plus its update, install and uninstall
 * utilities.
 */
namespace JRUtilitariosDeInstalacao.Dominio.Interfaces
{
    public interface IUtilitarioServico
    {
        string ObterVersaoInstalada();
        IUtilitario ObterServicoAtualizacao();
        IUtilitario ObterServicoInstalacao();
        IUtilitario ObterServicoDesinstalacao();
    }
}
