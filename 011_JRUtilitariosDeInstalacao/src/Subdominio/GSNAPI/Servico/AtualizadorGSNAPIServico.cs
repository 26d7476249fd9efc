/*
 * Updates an existing GSNAPI install as an ordered list of steps. Each step carries a caption, a
 * progress percentage and an unstarted Task, so building the list runs nothing. The update applies
 * only when the GSNAPI folder exists.
 */
using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Servico
{
    public class AtualizadorGSNAPIServico : BaseUtilitarioGSNAPI
    {
        /// <summary>
        /// The VALLAREN Sincronizador service reads through the GSNAPI, so it is stopped while the
        /// site's files are replaced; ConexaoODBC.txt is kept aside and put back with the new files.
        /// </summary>
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // Order matters here. Both services stop before any file is moved, and the connection
            // file is set aside before extraction. IIS starts before the GSNAPI site, and the site
            // starts before the Sincronizador that reads through it. Percentages climb from 0 to
            // 100, and only the download step passes true as its last argument.
            return new List<EtapaUtilitario>
            {
                new EtapaUtilitario("Iniciando atualização do GSNAPI", 0, new Task(InicioPadrao), false),
                new EtapaUtilitario("Baixando GSNAPI.zip", 0, new Task(BaixarArquivosTemporarios), true),
                new EtapaUtilitario("Parando serviço VALLAREN Sincronizador", 60, new Task(PararServicoJrSincronizador), false),
                new EtapaUtilitario("Parando GSNAPI no IIS", 62, new Task(PararServicoGSNAPInoIIS), false),
                new EtapaUtilitario("Guardando arquivo de conexão", 65, new Task(MoverArquivosInicial), false),
                new EtapaUtilitario("Extraindo arquivo GSNAPI.zip", 70, new Task(ExtrairArquivos), false),
                new EtapaUtilitario("Movendo arquivos para a pasta do GSNAPI", 75, new Task(MoverArquivosFinal), false),
                new EtapaUtilitario("Excluindo arquivos temporários", 80, new Task(ExcluirArquivosTemporarios), false),
                new EtapaUtilitario("Criando Permissão da pasta C:\\RALTERO\\GSNAPI", 85, new Task(CriarPermissaoNaNovaPasta), false),
                new EtapaUtilitario("Iniciando serviço IIS", 90, new Task(Util_IIS.IniciarServicoIIS), false),
                new EtapaUtilitario("Iniciando GSNAPI no IIS", 93, new Task(IniciarServicoGSNAPInoIIS), false),
                new EtapaUtilitario("Iniciando serviço VALLAREN Sincronizador", 96, new Task(IniciarServicoJrSincronizador), false),
                new EtapaUtilitario("Finalizando atualização GSNAPI", 100, new Task(FimPadrao), false)
            };
        }

        public override bool EhParaExecutarEtapas()
        {
            // False when the folder named by CaminhoGSNAPI is absent, so this updater never
            // creates a GSNAPI install from nothing.
            return UtilTratarArquivos.ObterSeArquivoOUPastaExiste(ConstantesGSNAPIUtilitario.CaminhoGSNAPI);
        }
    }
}
