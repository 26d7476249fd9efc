/*
 * Builds a LogDeErro record from application data, an optional client and an exception, adding the
 * machine name and an ID read from a configuration file under the user's roaming application data
 * folder. ObterLogDeErro is the public entry point, and it reads that file again each time a
 * record is built.
 */
using System;
using System.IO;
using System.Linq;
using UtilTratarErros.Dominio.Entidades;

namespace UtilTratarErros.Dominio.Adaptadores
{
    public class AdaptadorLogErro
    {
        public static String CaminhoDoArquivoDeConfiguracaoDoAnydesk = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "AnyDesk\\system.conf");

        public static LogDeErro ObterLogDeErro(DadosDoAplicativo aplicativo, ClienteLog cliente, Exception exception)
        {
            var logDeErro = new LogDeErro 
            { 
                NomeAplicacao = aplicativo.Nome,
                VersaoDoSistema = aplicativo.Versao,
                NomeComputador = Environment.MachineName,
                AnyDesk = ObterIdDoAnydesk(),
                Erro = exception
            };

            // Without a client, the client fields stay null, and ApiLogInfra's serializer then
            // leaves them out of the JSON.
            if (cliente != null)
            {
                logDeErro.ClienteNomeFantasia = cliente.ClienteNomeFantasia;
                logDeErro.ClienteRazaoSocial = cliente.ClienteRazaoSocial;
                logDeErro.ClienteCidade = cliente.ClienteCidade;
                logDeErro.ClienteCnpjCpf = cliente.ClienteCnpjCpf;
                logDeErro.ClienteInscricaoEstadual = cliente.ClienteInscricaoEstadual;
                logDeErro.SerialImpressora = cliente.SerialImpressora;
                logDeErro.CodigoPaf = cliente.CodigoPaf;
            }

            return logDeErro;
        }

        private static string ObterIdDoAnydesk()
        {
            string idAnyDesk = "";

            if (File.Exists(CaminhoDoArquivoDeConfiguracaoDoAnydesk))
            {
                // Keeps every line that contains the key anywhere in it; only the first match is
                // used below.
                var linhas = File.ReadAllText(CaminhoDoArquivoDeConfiguracaoDoAnydesk).Split('\n').Where(i => i.Contains("ad.anynet.id="));
                if (linhas.Count() >= 1)
                {
                    idAnyDesk = linhas.First();
                    // Takes everything after the first '=', so 'ad.anynet.id=123' gives '123'. A
                    // missing file or a file with no such line leaves the empty string.
                    idAnyDesk = idAnyDesk.Substring(idAnyDesk.IndexOf("=") + 1);
                }
            }

            return idAnyDesk;
        }
    }
}
