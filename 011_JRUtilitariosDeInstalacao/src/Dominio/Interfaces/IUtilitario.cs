using JRUtilitariosDeInstalacao.Dominio.Entidades;

namespace JRUtilitariosDeInstalacao.Dominio.Interfaces
{
    public interface IUtilitario
    {
        /// <summary>
        /// Roda as etapas
        /// </summary>
        void ExecutarEtapas();

        /// <summary>
        /// Chamada para obter a porcentagem, e a descrição da etapa atual.
        /// </summary>
        EtapaUtilitario ObterEtapaAtual();

        string ObterNome();

        /// <summary>
        /// Obtem o processando atual, indicando se a tarefa está em execução ou não.
        /// </summary>
        bool ObterEstahProcessando();

        /// <summary>
        /// Obtem o conluido atual, que indica se a tarefa foi ou não concluida.
        /// </summary>
        bool ObterEstahConluido();
        bool EhParaExecutarEtapas();
    }
}
