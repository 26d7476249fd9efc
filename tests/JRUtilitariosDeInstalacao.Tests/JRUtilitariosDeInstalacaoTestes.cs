/*
 * Tests the installation utility: its program list, the status comparison, an install and an
 * update, and three configuration screens. Everything is read and written under the fixed Windows
 * paths the code uses. The constructor creates a unique temporary folder and makes it the working
 * directory, so each test starts with nothing installed. Dispose restores the previous directory
 * and deletes the folder. Latest versions, logs and packages come from the server at
 * JRSERVIDOR_URL, and a program's Status comes from comparing its installed version file with the
 * server's latest version.
 */
using IntegracaoGSNAPI.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Servico;
using JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Servico;
using JRUtilitariosDeInstalacao.Subdominio.JRBackup.Aplicacao;
using JRUtilitariosDeInstalacao.Subdominio.JRBackup.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Aplicacao;
using JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Servico;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Servico;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Configuracao;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Configuracao.Dominio;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using UtilTratarErros.Dominio.Entidades;
using Xunit;

namespace JRUtilitariosDeInstalacao.Tests
{
    /// <summary>
    /// The programs' files go to the Windows paths the code names ("C:\RALTERO\..."); each test runs
    /// in a new empty working folder, where Mono (run without MONO_IOMAP, see sem-iomap.runsettings)
    /// keeps each such path as one name. The 9810 stand-in (JRSERVIDOR_URL) serves the program
    /// list and the installer packages. One class: the tests share the working folder setting.
    /// </summary>
    public class JRUtilitariosDeInstalacaoTestes : IDisposable
    {
        /// <summary>
        /// Saved so that Dispose can return to it before deleting the test folder, which keeps
        /// later tests out of a removed directory.
        /// </summary>
        private readonly string _pastaAnterior = Environment.CurrentDirectory;
        private readonly string _pasta = Path.Combine(Path.GetTempPath(), "jrutilitarios-" + Guid.NewGuid().ToString("N"));

        public JRUtilitariosDeInstalacaoTestes()
        {
            Directory.CreateDirectory(_pasta);
            Environment.CurrentDirectory = _pasta;
        }

        public void Dispose()
        {
            Environment.CurrentDirectory = _pastaAnterior;
            Directory.Delete(_pasta, true);
        }

        /// <summary>
        /// Keyed by application name; ToDictionary throws if the server lists the same name twice.
        /// </summary>
        private static Dictionary<string, ProgramaJR> ObterProgramas() =>
            new JRUtilitarioServico().ProgramasJr.ToDictionary(p => p.DadosDoAplicativo.Nome);

        [Fact]
        public void ListaOsProgramasDoServidorComASituacaoNesteComputador()
        {
            // An installed 3.4.0 must be older than the server's version, which gives the
            // Desatualizado status checked below.
            File.WriteAllText(@"C:\RALTERO\GSNAPI\versao.txt", "3.4.0");

            var servico = new JRUtilitarioServico();
            var programas = servico.ProgramasJr.ToDictionary(p => p.DadosDoAplicativo.Nome);

            foreach (var nome in new[] { "VALLAREN BACKUP", "GSNAPI", "VALLAREN SINCRONIZADOR", "VALLAREN SERVIÇO IMPRESSÃO", "VALLAREN PROCESSASYS",
                                         "VALLAREN PDV ECF", "VALLAREN PDV NFCE", "RALTERO", "MySQL", "ODBC", "VALLAREN Painel" })
                Assert.True(ProgramaJR.EhValido(programas[nome]), nome);
            Assert.Equal("3.4.0", programas["GSNAPI"].VersaoInstalada);
            Assert.Equal(EnumStatusProgramaJR.Desatualizado, programas["GSNAPI"].Status);
            // Programs with no files written in the empty folder read as not installed.
            Assert.Equal(EnumStatusProgramaJR.Desinstalado, programas["VALLAREN SINCRONIZADOR"].Status);
            Assert.False(programas["RALTERO"].EstahInstalado);
            // Logs are fetched from the server by program name and must include the program's
            // latest version.
            Assert.Contains(servico.ObterListaDeLogs("GSNAPI"), l => l.Versao == programas["GSNAPI"].DadosDoAplicativo.UltimaVersao);
        }

        [Theory]
        [InlineData("3.4.0", EnumStatusProgramaJR.Desatualizado)]
        [InlineData("3.4.1", EnumStatusProgramaJR.Instalado)]
        [InlineData("3.10.0", EnumStatusProgramaJR.Atualizado)]
        [InlineData(null, EnumStatusProgramaJR.Desinstalado)]
        public void ASituacaoComparaAVersaoInstaladaComADoServidor(string instalada, EnumStatusProgramaJR esperada)
        {
            if (instalada != null)
                File.WriteAllText(@"C:\RALTERO\GSNAPI\versao.txt", instalada + Environment.NewLine);
            var programa = new ProgramaJR(new Aplicativo("GSNAPI") { UltimaVersao = "3.4.1" });

            programa.AdicionarServico(new UtilitarioGSNAPIServico());

            Assert.Equal(esperada, programa.Status);
        }

        /// <summary>
        /// What the update window runs when started for the panel only: download, extract and move.
        /// </summary>
        [Fact]
        public void AtualizarSomenteOPainelInstalaAVersaoDoServidor()
        {
            Assert.Equal(EnumStatusProgramaJR.Desatualizado, ObterProgramas()["VALLAREN Painel"].Status);
            var atualizador = new JRUtilitarioAtualizadorServico(true);

            // Runs the whole update before returning: afterwards it reports finished, with the
            // current step at 100 percent.
            atualizador.Atualizar();

            Assert.True(atualizador.ObterSeFoiFinalizado());
            Assert.Equal(100, atualizador.ObterEtapaAtual().Porcentagem);
            var painel = ObterProgramas()["VALLAREN Painel"];
            Assert.Equal(EnumStatusProgramaJR.Instalado, painel.Status);
            // The installed version reads as the server's version with '.0' appended.
            Assert.Equal(painel.DadosDoAplicativo.UltimaVersao + ".0", painel.VersaoInstalada);
        }

        /// <summary>
        /// Subclass used to reach the installer's file steps, so the test can run them without the
        /// rest of the install.
        /// </summary>
        private class InstaladorRALTEROSemJanelas : InstaladorRALTEROServico
        {
            /// <summary>The install's file steps; the others (dlls, ODBC, database) are Windows's.</summary>
            public void BaixarExtrairEMover()
            {
                BaixarDLLs();
                ExtrairArquivoATJR();
                MoverArquivosRALTERO();
            }
        }

        [Fact]
        public void InstalarORALTEROBaixaExtraiEMoveOPacoteDoServidor()
        {
            var programa = ObterProgramas()["RALTERO"];
            Assert.Equal(EnumStatusProgramaJR.Desinstalado, programa.Status);

            new InstaladorRALTEROSemJanelas().BaixarExtrairEMover();

            // After the file steps, the installed version equals the server's latest and the
            // status becomes Instalado.
            Assert.Equal(programa.DadosDoAplicativo.UltimaVersao, new UtilitarioRALTEROServico().ObterVersaoInstalada());
            Assert.Equal(EnumStatusProgramaJR.Instalado, ObterProgramas()["RALTERO"].Status);
        }

        [Fact]
        public void ConfiguracaoDasImpressorasGravaELeNaOrdem()
        {
            var motor = new MotorTelaConfiguracaoImpressao();

            // Printers 1 and 2, each with a model and a network path; the list read back must keep
            // their order and all three fields.
            motor.SalvarConfiguracoes(new List<ConfiguracaoImpressora> { new ConfiguracaoImpressora(1, "EPSONT20", @"\\caixa\epson"), new ConfiguracaoImpressora(2, "BEMATECH", @"\\cozinha\bema") });
            var lidas = motor.ObterConfiguracaoTemporaria();

            Assert.Equal(new[] { 1, 2 }, lidas.Select(i => i.Numero));
            Assert.Equal(new[] { "EPSONT20", "BEMATECH" }, lidas.Select(i => i.Modelo));
            Assert.Equal(new[] { @"\\caixa\epson", @"\\cozinha\bema" }, lidas.Select(i => i.Caminho));
        }

        [Fact]
        public void ConfiguracaoDoBackupGravaELeAsMesmasLinhas()
        {
            var motor = new MotorTelaDeConfiguracaoBackupJR();
            var configuracao = new ConfiguracaoBackupJR(@"D:\", @"E:\Backup", @"\\nas\backup", @"C:\RALTERO\");
            // Six time slots; ':' marks an empty one.
            configuracao.AdicionarHoraAgendada(new List<string> { "08:00", "12:30", "18:00", ":", ":", ":" });

            // Saved twice on purpose: the file must be rewritten rather than appended, so it still
            // has 26 lines.
            motor.SalvarConfiguracoes(configuracao);
            motor.SalvarConfiguracoes(configuracao);
            var lida = motor.ObterConfiguracoes();

            Assert.Equal(26, File.ReadAllLines(@"c:\raltero\ConfigBackup.ini").Length);
            Assert.Equal(new[] { @"D:\", @"E:\Backup", @"\\nas\backup", @"C:\RALTERO\" }, new[] { lida.DiscoOrigem, lida.DestinhoPrincipal, lida.DestinoSecundario, lida.CaminhoDoCripto });
            // Slots are numbered from 1; slot 4 is the first empty one and reads back as ':'.
            Assert.Equal(new[] { "08:00", "12:30", "18:00", ":" }, Enumerable.Range(1, 4).Select(lida.ObterHoraAgendada));
            // MascaraHora inserts ':' after the second digit, so '143' becomes '14:3'.
            Assert.Equal("14:3", motor.MascaraHora("143"));
        }

        [Fact]
        public void ConfiguracaoDoSincronizadorGravaLeETestaOServidor()
        {
            // Falls back to port 9810 on the loopback address when the variable is unset.
            var servidor = new Uri(Environment.GetEnvironmentVariable("JRSERVIDOR_URL") ?? "http://127.0.0.1:9810");
            // With no local file yet, the configuration reads localhost as the server.
            Assert.Equal("localhost", ConfiguracoesHelper.ObterConfiguracaoDoArquivoLocal().Servidor);

            ConfiguracoesHelper.SalvarConfiguracaoDoArquivoLocal(new ConfiguracaoJRSincronizador(servidor.Host, servidor.Port.ToString()));
            var lida = ConfiguracoesHelper.ObterConfiguracaoDoArquivoLocal();

            Assert.Equal($"http://{servidor.Host}:{servidor.Port}/api/v1/", lida.URL);
            Assert.True(ConfiguracoesHelper.TestarGSNAPI(lida));
            // TestarGSNAPI succeeds against the running server and throws when nothing listens on
            // the port.
            Assert.ThrowsAny<Exception>(() => ConfiguracoesHelper.TestarGSNAPI(new ConfiguracaoJRSincronizador(servidor.Host, "9")));
            // A port containing letters makes EhValida throw RetornoErro.
            Assert.Throws<RetornoErro>(() => new ConfiguracaoJRSincronizador(servidor.Host, "95a").EhValida());
        }
    }
}
