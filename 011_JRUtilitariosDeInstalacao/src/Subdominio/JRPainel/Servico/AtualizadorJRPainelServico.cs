/*
 * Installs or updates the panel by copying files instead of running a setup. The package is
 * downloaded into the shared temp folder, extracted as a zip into a subfolder, moved to
 * C:\JRPDV\JRPainel, and then the temp folder is cleared. The temp folder is also cleared before
 * the download, so leftovers from an earlier run are gone before the new files arrive.
 */
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.JRPainel.Dominio;
using System.Collections.Generic;
using System.IO.Compression;
using System.Threading.Tasks;
using static Compartilhado.Servicos.UtilTratarArquivos;
using static Compartilhado.Util.UtilCriptografia;
using static JRUtilitariosDeInstalacao.Dominio.Constantes.ConstantesJRUtilitario;
using static JRUtilitariosDeInstalacao.Subdominio.JRPainel.Dominio.ConstantesUtilitarioJRPainel;

namespace JRUtilitariosDeInstalacao.Subdominio.JRPainel.Servico
{
    class AtualizadorJRPainelServico : BaseUtilitario
    {
        public AtualizadorJRPainelServico(string nome) : base(nome)
        {
        }

        /// <summary>
        /// Always true, since the same steps apply whether or not the panel is already present.
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            return true;
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            return new List<EtapaUtilitario>()
            {
                new EtapaUtilitario("Iniciando", 0,new Task(InicioPadrao), false),
                new EtapaUtilitario("Limpando arquivos temporários", 0,new Task(ExcluirArquivosTemporarios), false),
                new EtapaUtilitario("Baixando arquivos", 0,new Task(BaixarArquivosTemporarios),true),
                new EtapaUtilitario("Extraindo para pasta temporária", 60,new Task(ExtrairParaPastaTemporaria), false),
                new EtapaUtilitario("Movendo arquivos para pasta do VALLAREN painel",70, new Task(MoverArquivosParaDiretorioDeDestino), false),
                new EtapaUtilitario("Limpando arquivos temporários", 90,new Task(ExcluirArquivosTemporarios), false),
                new EtapaUtilitario("Finalizando", 100, new Task(FimPadrao), false)
            };
        }

        protected override void BaixarArquivosTemporarios()
        {
            // The download path is ArquivoDownload, the same file that ExtrairParaPastaTemporaria
            // opens as a zip.
            BaixarArquivos(ObterURLdoInstalador("VALLAREN PAINEL"), ArquivoDownload, 50, 0);
        }

        internal void ExtrairParaPastaTemporaria()
        {
            ExtrairArquivoZip(ArquivoDownload,PastaTemporariaDownload);
        }

        /// <summary>
        /// Blocks until the move finishes, so the clean-up step that follows cannot delete the
        /// extracted files before they reach the destination.
        /// </summary>
        internal void MoverArquivosParaDiretorioDeDestino()
        {
            MoverPasta(PastaTemporariaDownload, PastaDestino).Wait();
        }
        internal void ExcluirArquivosTemporarios()
        {
            // Deletes the whole shared TempDownloadJR folder and not only the panel's subfolder,
            // so files that other utilities placed there are removed too.
            ExcluirPasta(PastaTemporaria).Wait();
        }
    }
}
