/*
 * Installs the Doro PDF writer only when the registry lookup for "Doro 2.13" finds nothing. The
 * steps download a zip, unzip it into a temporary folder, run the bundled installer silently with
 * administrator rights, copy the extracted config folder into the install folder and both system
 * folders, register the bundled font, and delete the temporary folder. Each step's lambda is
 * wrapped in an unstarted Task, so nothing runs until the step list is executed.
 */
using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.RALTERO.ProgramasAuxiliares.Doro
{
    public class UtilitarioDoroServico : BaseUtilitario
	{
		string DownloadUrl;

		const string DownloadCaminho = "C:\\RALTERO\\TempDownloadJR\\Doro\\dorocompleto.zip";
		const string CaminhoTemporario = "C:\\RALTERO\\TempDownloadJR\\Doro\\";
		const string CaminhoExecutavelTemporario = "C:\\RALTERO\\TempDownloadJR\\Doro\\DoroInstalador.exe";
		const string CaminhoConfiguracao = "C:\\RALTERO\\TempDownloadJR\\Doro\\config";
		const string CaminhoFonte = "C:\\RALTERO\\TempDownloadJR\\Doro\\config\\Cia_itft.ttf";
		const string CaminhoInstalcao = "C:\\Program Files (x86)\\DoroPDFWriter\\";


		public UtilitarioDoroServico() : base("Doro 2.13")
		{
			DownloadUrl = ConstantesJRUtilitario.ObterURLdoInstalador("DORO");
		}

        public override bool EhParaExecutarEtapas()
        {
            return !UtilRegedit.ObterProgramaInstalado(Nome).Any();
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
		{
			// Configurar reads the font and the config folder from the temporary folder, so it
			// must stay before ExcluirArquivosTemp.
			return new List<EtapaUtilitario>()
			{
				new EtapaUtilitario("Iniciando instalação " + Nome,0,new Task(()=>InicioPadrao())),
				new EtapaUtilitario("Baixando arquivos " + Nome,0,new Task(()=>BaixarArquivosTemporarios()),true),
				new EtapaUtilitario("Extraindo arquivos " + Nome,70,new Task(()=>Extrair()),true),
				new EtapaUtilitario("Instalando arquivos " + Nome,80,new Task(()=>Instalar())),
				new EtapaUtilitario("Configurando " + Nome,85,new Task(()=>Configurar())),
				new EtapaUtilitario("Excluindo arquivos " + Nome,90,new Task(()=>ExcluirArquivosTemp())),
				new EtapaUtilitario("Finalizando instalação " + Nome,100,new Task(()=>FimPadrao()))
			};
		}

		protected override void BaixarArquivosTemporarios()
		{
			BaixarArquivos(DownloadUrl, DownloadCaminho,70);
		}

		protected void Extrair()
		{
			UtilTratarArquivos.ExtrairArquivoZip(DownloadCaminho, CaminhoTemporario);
		}

		protected void ExcluirArquivosTemp()
		{
			UtilTratarArquivos.ExcluirPasta(CaminhoTemporario).Wait();
		}

		private void Instalar()
		{
			// The executable path is inserted without quotes; it contains no spaces, so the
			// command line splits into the path plus the two switches.
			UtilCMD.ExecutarCommandNoCmdComoAdministrator($"{CaminhoExecutavelTemporario} /VERYSILENT /NORESTART");
		}

		private void Configurar()
		{
			UtilTratarArquivos.CopiarPasta(CaminhoConfiguracao, CaminhoInstalcao).Wait();
			// SystemX86 and System are separate folders on 64-bit Windows, so the config is copied
			// to both.
			UtilTratarArquivos.CopiarPasta(CaminhoConfiguracao, Environment.GetFolderPath(Environment.SpecialFolder.SystemX86)).Wait();
			UtilTratarArquivos.CopiarPasta(CaminhoConfiguracao, Environment.GetFolderPath(Environment.SpecialFolder.System)).Wait();

			MetodosPublicos.RegistrarFonte(new FileInfo(CaminhoFonte));
		}
	}
}
