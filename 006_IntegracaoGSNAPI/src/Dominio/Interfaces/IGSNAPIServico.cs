/*
 * Contract for fetching the application list, one application's update log by name, and the
 * installer list.
 */
using System.Collections.Generic;

namespace IntegracaoGSNAPI.Dominio.Interfaces
{
    public interface IGSNAPIServico
    {
        IEnumerable<Entidades.Aplicativo> ObterListaDeAplicativosJR();

        IEnumerable<Entidades.LogAplicativo> ObterLogDeAtualizacao(string nome);

        IEnumerable<Entidades.Instalador> ObterListaDeInstaladores();
    }
}
