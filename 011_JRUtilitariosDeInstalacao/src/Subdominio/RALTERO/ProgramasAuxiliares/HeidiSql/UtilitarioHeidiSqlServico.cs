/*
 * Installs HeidiSQL only when the registry lookup for "HeidiSQL" returns an empty version string.
 * The download is itself the setup executable, so there is no extraction step. The file is run
 * silently as administrator, and then the temporary folder holding it is deleted.
 */
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;
using Compartilhado.Servicos;
using Compartilhado.Util;

namespace JRUtilitariosDeInstalacao.Subdominio.RALTERO.ProgramasAuxiliares.HeidiSql
{
    public class UtilitarioHeidiSqlServico : BaseUtilitario
    {

        private string DownloadUrl;

        private const string DownloadCaminho = "C:\\RALTERO\\TempDownloadJR\\HeidiSQL\\hd12.exe";
        private const string CaminhoTemporario = "C:\\RALTERO\\TempDownloadJR\\HeidiSQL\\";

        public UtilitarioHeidiSqlServico() : base("HeidiSQL")
        {
            DownloadUrl = ConstantesJRUtilitario.ObterURLdoInstalador("HEIDISQL");
        }

        public override bool EhParaExecutarEtapas()
        {
            return UtilRegedit.ObterVersaoProgramaInstaladoPeloRegedit(Nome).Equals("");
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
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
            // The file is saved inside CaminhoTemporario, so deleting that folder later also
            // removes the installer.
            BaixarArquivos(DownloadUrl, DownloadCaminho,80);
        }

        protected void ExcluirArquivosTemp()
        {
            UtilTratarArquivos.ExcluirPasta(CaminhoTemporario).Wait();
        }

        private void Instalar()
        {
            // Runs the downloaded file directly. The file must still exist, so ExcluirArquivosTemp
            // comes after this step in the list.
            UtilCMD.ExecutarCommandNoCmdComoAdministrator($"{DownloadCaminho} /VERYSILENT /NORESTART");
        }
    }
}
