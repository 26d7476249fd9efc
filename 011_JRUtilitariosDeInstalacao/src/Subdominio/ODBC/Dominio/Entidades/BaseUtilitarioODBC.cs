/*
 * Shared steps for the ODBC install, update and uninstall services. DownloadTemporario ties the
 * download to the MSI install, and PastaTemporario ties both to the cleanup that deletes the
 * folder. Uninstalling uses Nome, and AtualizarConexoesOdbc rebuilds connections after a
 * reinstall.
 */
using Compartilhado.Dominio.Entidades;
using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ODBC.Dominio.Constantes;
using System.Security;

namespace JRUtilitariosDeInstalacao.Subdominio.ODBC.Dominio.Entidades
{
    public abstract class BaseUtilitarioODBC : BaseUtilitario
    {
        public BaseUtilitarioODBC() : base(ConstantesUtilitarioODBC.Nome)
        {
        }

        /// <summary>
        /// Verifica se as etapas são necessarias , retorna true se for necessario uma etapas
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            // The installer service overrides this with the inverse test.
            return UtilRegedit.ObterSeProgramaEstahInstalado(Nome);
        }

        /// <summary>
        /// Metodo para baixar os arquivos para fazer a instalação do programa
        /// </summary>
        protected override void BaixarArquivosTemporarios()
        {
            // Downloads the MSI to the exact path that InstalarODBC later installs from.
            BaixarArquivos(ConstantesJRUtilitario.ObterURLdoInstalador("ODBC"), ConstantesUtilitarioODBC.DownloadTemporario, 25, 0);
        }

        #region Metodos Padrões de Instalação

        protected void InstalarODBC()
        {
            MetodosPublicos.InstalarSoftware(Compartilhado.Dominio.Enumeraveis.TipoInstalacao.MSI, ConstantesUtilitarioODBC.DownloadTemporario, "");
        }

        protected void RemoverArquivosTemporarios()
        {
           UtilTratarArquivos.ExcluirPasta(ConstantesUtilitarioODBC.PastaTemporario).Wait();
        }

        protected void DesinstalarODBC()
        {
            UtilCMD.RemoverPrograma(Nome);            
        }

        internal void AtualizarConexoesOdbc()
        {
           // Reads the registry connections matching the two names and re-adds each one through
           // PowerShell. An empty list adds nothing.
           var conexoes = UtilRegedit.ObterListaDeConexoesODBC(new string[] { "raltero", "ecf" });

            conexoes.ForEach(i => UtilPowerShell.AdicionarConexaoODBC(i));
        }

        #endregion
    }
}
