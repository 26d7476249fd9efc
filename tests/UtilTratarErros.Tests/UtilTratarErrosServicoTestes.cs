/*
 * Checks UtilTratarErrosServico.TratarException through what it leaves behind: a dated log file in
 * a fresh folder, and an entry in the /api/SacLogs list of the server at JRSERVIDOR_URL. Each test
 * names its application with a new GUID, so its entry can be told apart among all the server's
 * logs. A SomenteGravarException with text is written to the file and sent along with the client's
 * data. A cancellation and a blank message leave no folder and no server entry.
 */
using System;
using System.IO;
using System.Net.Http;
using UtilTratarErros.Dominio.Entidades;
using UtilTratarErros.Servico;
using Xunit;

namespace UtilTratarErros.Tests
{
    /// <summary>Needs JRSERVIDOR_URL pointing at the stand-in (scripts/test.sh sets it).</summary>
    public class UtilTratarErrosServicoTestes
    {
        private static string LogsDoServidor() =>
            new HttpClient().GetStringAsync(Environment.GetEnvironmentVariable("JRSERVIDOR_URL") + "/api/SacLogs").Result;

        [Fact]
        public void SomenteGravarExceptionGravaOArquivoEEnviaAoServidorDeLog()
        {
            var pasta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) + "\\";
            var aplicativo = new DadosDoAplicativo("TesteLog" + Guid.NewGuid().ToString("N"), "1.0");
            var servico = new UtilTratarErrosServico(aplicativo, pasta, new ClienteLog("Fantasia", "Razao", "Cidade", "123", "IE", "PAF", "SERIAL"));

            servico.TratarException(new SomenteGravarException("falha gravada"));

            // The name carries the current day, month and four-digit year, with no separators.
            var arquivo = Path.Combine(pasta, $"Log_{DateTime.Now:ddMMyyyy}.txt");
            Assert.Contains("ERRO - falha gravada", File.ReadAllText(arquivo));
            var logs = LogsDoServidor();
            Assert.Contains(aplicativo.Nome, logs);
            Assert.Contains("\"ClienteCnpjCpf\":\"123\"", logs);
        }

        [Fact]
        public void CancelamentoEMensagemVaziaNaoGravamNada()
        {
            var pasta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) + "\\";
            var aplicativo = new DadosDoAplicativo("TesteCancelado" + Guid.NewGuid().ToString("N"), "1.0");
            var servico = new UtilTratarErrosServico(aplicativo, pasta);

            servico.TratarException(new OperationCanceledException("cancelado"));
            servico.TratarException(new SomenteGravarException(" "));

            // The test only names the folder and never creates it, so its absence shows that the
            // service wrote nothing.
            Assert.False(Directory.Exists(pasta));
            Assert.DoesNotContain(aplicativo.Nome, LogsDoServidor());
        }
    }
}
