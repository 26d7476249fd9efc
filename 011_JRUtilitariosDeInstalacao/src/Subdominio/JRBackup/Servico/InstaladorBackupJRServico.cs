/*
 * Installs the backup utility after collecting a connection and a backup configuration. When
 * command-line arguments are given, the first one is turned into the crypto file; otherwise a
 * connection dialog is shown and must be confirmed. The configuration screen is shown in both
 * cases, and cancelling either screen throws OperacaoCancelada before any step runs. The steps
 * then download and unpack the package, copy the connection file, install Setup.msi and start the
 * service.
 */
using Compartilhado.Util;
using Criptografia.Apresentacao;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using JRUtilitariosDeInstalacao.Subdominio.JRBackup.Apresentacao;
using JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;
using UtilTratarErros.Dominio.Constantes;
using static JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Constantes.ConstantesJRBackupUtilitario;
using static JRUtilitariosDeInstalacao.Dominio.Constantes.ConstantesJRUtilitario;
using static Compartilhado.Servicos.UtilTratarArquivos;
using Compartilhado.Servicos;
using Compartilhado.Dominio.Enumeraveis;

namespace JRUtilitariosDeInstalacao.Subdominio.JRBackup.Servico
{
    public class InstaladorBackupJRServico : BaseUtilitarioJRBackup
    {

        /// <summary>
        /// Starts as an empty array, but the constructor overwrites it with whatever it is given,
        /// including null.
        /// </summary>
        public string[] Argumentos { get; private set; } = new string[] { };

        public InstaladorBackupJRServico(string[] argumentos)
        {
            Argumentos = argumentos;
        }

        public override void ExecutarEtapas()
        {
            ConexaoDeInstalacao viewConncexao = new ConexaoDeInstalacao("", "", true);
            TelaConfiguracaoBackup telaConfiguracao = new TelaConfiguracaoBackup();
            // A null or empty array falls through to the dialog, so only a non-empty array skips
            // it.
            if (Argumentos != null && Argumentos.Length > 0)
            {
                TratarArgumentos();
            }
            else
            {
                viewConncexao.ShowDialog();
                // When Avancar is false the user did not go on, and the throw stops the method
                // before VerificarEtapas can run any step.
                if (!viewConncexao.Avancar) throw TabelaDeErros.OperacaoCancelada;
            }
            telaConfiguracao.ShowDialog();
            if (!telaConfiguracao.Avancar) throw TabelaDeErros.OperacaoCancelada;
            // Runs only after both screens have been confirmed, or after the arguments have been
            // handled and the configuration screen confirmed.
            VerificarEtapas();
        }

        private void TratarArgumentos()
        {
            // Only the first argument is used; any others are ignored.
            UtilCriptografia.ConverterJsonParaArquivoCripto(Argumentos[0]);
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // Unlike the update, this list does not stop the service or remove an old version, and
            // its download step carries false as the last flag.
            return new List<EtapaUtilitario>() {
                new EtapaUtilitario("Iniciando instalação", 0, new Task(InicioPadrao), false),
                new EtapaUtilitario("Excluir arquirvos temporários", 0, new Task(ExcluirArquivosTemporarios), false),
                new EtapaUtilitario("Baixando arquivos temporários", 0, new Task(BaixarArquivosTemporarios), false),
                new EtapaUtilitario("Extraindo arquivos temporários", 75, new Task(ExtrairPacote), false),
                new EtapaUtilitario("Criando arquivo cripto", 80, new Task(CriandoArquivoCripto), false),
                new EtapaUtilitario("Instalando pacote", 85, new Task(InstalarPacote), false),
                new EtapaUtilitario("Iniciando serviço", 90, new Task(IniciarServico), false),
                new EtapaUtilitario("Excluir arquivos temporários", 95, new Task(ExcluirArquivosTemporarios), false),
                new EtapaUtilitario("Finalizando", 100, new Task(FimPadrao), false)
                };
        }

        public override bool EhParaExecutarEtapas()
        {
            return true;
        }
    }
}
