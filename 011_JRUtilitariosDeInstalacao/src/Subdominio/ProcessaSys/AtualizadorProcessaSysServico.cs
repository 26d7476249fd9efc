/*
 * Builds the list of update steps for ProcessaSys, with two variants. The choice depends on
 * whether the folder c:\PROCESSASISWEB\ exists. Each step pairs a label, a progress percentage and
 * an unstarted Task wrapping an inherited action. No step runs while the list is built. The
 * variant for that folder also removes the IIS site, re-adds it after the files are moved and
 * deletes the old folder.
 */
using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.ProcessaSys
{
    public class AtualizadorProcessaSysServico : BaseUtilitarioProcessaSys
    {
        #region Metodos
        /// <summary>
        /// The check here only looks at the old folder. If only the folder under C:\RALTERO exists,
        /// the standard list is used.
        /// </summary>
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(@"c:\PROCESSASISWEB\"))
                return ObterListaDeEtapasVersaoAntiga();

            // new Task creates tasks that have not started, so nothing runs here. In order:
            // download and restart IIS, stop the site, move files, extract, move again, clean up,
            // set permissions, start IIS and start the site. The download and IIS restart steps
            // pass an extra true flag.
            List<EtapaUtilitario> listaEtapas = new()
            {
                new EtapaUtilitario("Iniciando atualização do ProcessaSys", 0, new Task(InicioPadrao)),
                new EtapaUtilitario("Download atualização do ProcessaSys", 0, new Task(BaixarArquivosTemporarios), true),
                new EtapaUtilitario("Reiniciando IIS", 60, new Task(ReiniciarIIS), true),
                new EtapaUtilitario("Parando serviço ProcessaSys no IIS", 65, new Task(PararServicoProcessaSysnoIIS)),
                new EtapaUtilitario("Mover arquivos inicial", 70, new Task(MoverArquivosInicial)),
                new EtapaUtilitario("Extrair Download", 75, new Task(ExtrairArquivos)),
                new EtapaUtilitario("Mover arquivos final", 80, new Task(MoverArquivosFinal)),
                new EtapaUtilitario("Excluindo arquivos temporários", 85, new Task(ExcluirArquivosTemporarios)),
                new EtapaUtilitario("Criar permissão na pasta ProcessaSys", 90,new Task(CriarPermissaoNaNovaPasta)),
                new EtapaUtilitario("Iniciando serviço IIS", 92, new Task(Util_IIS.IniciarServicoIIS)),
                new EtapaUtilitario("Iniciar serviço ProcessaSys no IIS", 95, new Task(IniciarServicoProcessaSysnoIIS)),
                new EtapaUtilitario("Finalizando atualização ProcessaSys", 100,new Task(FimPadrao)),
            };

            return listaEtapas;
        }

        private List<EtapaUtilitario> ObterListaDeEtapasVersaoAntiga()
        {
            // This differs from the standard list in three ways. The IIS site is removed before
            // extraction and added again after the files are moved. Temporary files and the old
            // folder are deleted after the site restarts. The progress values here are not in list
            // order.
            List<EtapaUtilitario> listaEtapas = new()
            {
                new EtapaUtilitario("Iniciando atualização do ProcessaSys", 0, new Task(InicioPadrao)),
                new EtapaUtilitario("Download atualização do ProcessaSys", 0, new Task(BaixarArquivosTemporarios), true),
                new EtapaUtilitario("Reiniciando IIS", 60, new Task(ReiniciarIIS), true),
                new EtapaUtilitario("Parando serviço ProcessaSys no IIS", 65, new Task(PararServicoProcessaSysnoIIS)),
                new EtapaUtilitario("Removendo serviço ProcessaSys no IIS", 65, new Task(RemoverProcessaSysnoIIS)),
                new EtapaUtilitario("Extrair Download", 75, new Task(ExtrairArquivos)),
                new EtapaUtilitario("Mover arquivos para pasta RALTERO", 80, new Task(MoverArquivosAtualizacaoAntigoParaNovo)),
                new EtapaUtilitario("Criar permissão na pasta GSNAPI", 90,new Task(CriarPermissaoNaNovaPasta)),
                new EtapaUtilitario("Criar novo serviço no IIS", 90, new Task(AdicionarProcessaSYSaoIIS)),
                new EtapaUtilitario("Iniciando serviço IIS", 92, new Task(Util_IIS.IniciarServicoIIS)),
                new EtapaUtilitario("Iniciar serviço ProcessaSys no IIS", 95, new Task(IniciarServicoProcessaSysnoIIS)),
                new EtapaUtilitario("Excluindo arquivos temporários", 85, new Task(ExcluirArquivosTemporarios)),
                new EtapaUtilitario("Excluindo pasta antiga", 85, new Task(ExcluirPastaAntigaProcessaSysnoIIS)),
                new EtapaUtilitario("Finalizando atualização ProcessaSys", 100,new Task(FimPadrao)),
            };

            return listaEtapas;
        }

        /// <summary>
        /// Updates only when one of the two known install folders exists, the old one or the one
        /// under C:\RALTERO.
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            return UtilTratarArquivos.ObterSeArquivoOUPastaExiste(@"c:\PROCESSASISWEB\")
                || UtilTratarArquivos.ObterSeArquivoOUPastaExiste(@"C:\RALTERO\PROCESSASISWEB\");
        }

        #endregion
    }
}
