/*
 * Installs the Crystal Reports runtime from an MSI package. The package is downloaded to a
 * temporary folder, installed through MetodosPublicos.InstalarSoftware, and then the folder is
 * deleted. The steps apply only when the registry shows no version under the name Crystal Reports.
 */
using Compartilhado.Dominio.Enumeraveis;
using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.RALTERO.ProgramasAuxiliares.Crystal
{
    /// <summary>
    /// Crystal Reports runtime the VALLAREN Gerente prints with; installed only when missing.
    /// </summary>
    public class UtilitarioCrystalServico : BaseUtilitario
    {
        private string DownloadUrl;

        private const string DownloadCaminho = "C:\\RALTERO\\TempDownloadJR\\Crystal\\CRRuntime.msi";
        private const string CaminhoTemporario = "C:\\RALTERO\\TempDownloadJR\\Crystal\\";

        public UtilitarioCrystalServico() : base("Crystal Reports")
        {
            // Looked up once, by the CRYSTAL key.
            DownloadUrl = ConstantesJRUtilitario.ObterURLdoInstalador("CRYSTAL");
        }

        public override bool EhParaExecutarEtapas()
        {
            // An empty version string means not installed; any version found makes this false.
            return UtilRegedit.ObterVersaoProgramaInstaladoPeloRegedit(Nome).Equals("");
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // Each lambda is wrapped in an unstarted Task; only the download step passes true.
            return new List<EtapaUtilitario>()
            {
                new EtapaUtilitario("Iniciando instalação " + Nome,0,new Task(()=>InicioPadrao())),
                new EtapaUtilitario("Baixando arquivos " + Nome,0,new Task(()=>BaixarArquivosTemporarios()),true),
                new EtapaUtilitario("Instalando arquivos " + Nome,80,new Task(()=>Instalar())),
                new EtapaUtilitario("Excluindo arquivos " + Nome,90,new Task(()=>ExcluirArquivosTemp())),
                new EtapaUtilitario("Finalizando instalação " + Nome,100,new Task(()=>FimPadrao()))
            };
        }

        protected override void BaixarArquivosTemporarios()
        {
            // The 80 matches the percentage of the install step after the download.
            BaixarArquivos(DownloadUrl, DownloadCaminho, 80);
        }

        protected void ExcluirArquivosTemp()
        {
            // Deletes the folder holding the downloaded MSI; Wait blocks until it is gone.
            UtilTratarArquivos.ExcluirPasta(CaminhoTemporario).Wait();
        }

        private void Instalar()
        {
            MetodosPublicos.InstalarSoftware(TipoInstalacao.MSI, DownloadCaminho, "");
        }
    }
}
