/*
 * Checks the server-listing service against a running server, and its failure when no server
 * answers. The first test ties the three lists together: the JRBackup entry's latest version and
 * subversion must appear in its update log, and its installer URL must start with the configured
 * server address. The second test runs the call in a fresh AppDomain through ChamadaSemServidor
 * and expects the connection-failure message.
 */
using System;
using System.Linq;
using IntegracaoGSNAPI.Servico;
using UtilTratarErros.Dominio.Entidades;
using Xunit;

namespace IntegracaoGSNAPI.Tests
{
    /// <summary>Against the 9810 stand-in (JRSERVIDOR_URL set by scripts/test.sh).</summary>
    public class GSNAPIServicoTestes
    {
        [Fact]
        public void ObtemAplicativosLogEInstaladoresDoServidor()
        {
            var servico = new GSNAPIServico();

            // First throws if the server lists no application named JRBackup, so a missing entry
            // fails here.
            var aplicativo = servico.ObterListaDeAplicativosJR().First(a => a.Nome == "JRBackup");
            Assert.False(string.IsNullOrEmpty(aplicativo.UltimaVersao));

            var log = servico.ObterLogDeAtualizacao("JRBackup").ToList();
            // The log must hold an entry whose version and subversion both match the list's
            // latest, not just the version.
            Assert.Contains(log, l => l.Versao == aplicativo.UltimaVersao && l.SubVersao == aplicativo.UltimaSubVersao);

            var instalador = servico.ObterListaDeInstaladores().First(i => i.Nome == "JRBackup");
            Assert.StartsWith(Environment.GetEnvironmentVariable("JRSERVIDOR_URL"), instalador.URL);
        }

        [Fact]
        public void SemServidorLancaRetornoErro()
        {
            // Another AppDomain, so that the server list is read anew while the setting points at a closed port.
            var anterior = Environment.GetEnvironmentVariable("JRSERVIDOR_URL");
            Environment.SetEnvironmentVariable("JRSERVIDOR_URL", "http://127.0.0.1:9");
            // Passing the current domain's setup gives the new domain the same base directory, so
            // it can load this test assembly and the service.
            var dominio = AppDomain.CreateDomain("semservidor", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                var chamada = (ChamadaSemServidor)dominio.CreateInstanceAndUnwrap(typeof(ChamadaSemServidor).Assembly.FullName, typeof(ChamadaSemServidor).FullName);
                Assert.Equal("Não foi possível estabelecer conexão com o servidor", chamada.Erro());
            }
            finally
            {
                // Unloads the domain and restores the old address in the finally, so a failed
                // assertion does not leave other tests pointing at the dead port.
                AppDomain.Unload(dominio);
                Environment.SetEnvironmentVariable("JRSERVIDOR_URL", anterior);
            }
        }
    }

    /// <summary>
    /// Deriving from MarshalByRefObject makes Erro run inside the new domain, and only the returned
    /// string crosses back.
    /// </summary>
    public class ChamadaSemServidor : MarshalByRefObject
    {
        public string Erro()
        {
            // Returns null when the call succeeds, so the assertion then fails on the compared
            // value instead of by an exception crossing domains.
            try { new GSNAPIServico().ObterListaDeAplicativosJR(); return null; }
            catch (RetornoErro e) { return e.Message; }
        }
    }
}
