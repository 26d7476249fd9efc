using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows;
using BancoDeDados.Servico;
using JREnvioEmail.Apresentacao;
using JREnvioEmail.Dominio.Entidades;
using JREnvioEmail.Infra;
using JREnvioEmail.Servico;
using JREnvioEmail.Util;
using Newtonsoft.Json;

[assembly: InternalsVisibleTo("JREnvioEmail.Tests")]

namespace JREnvioEmail
{
    /// <summary>
    /// Start: plainly it opens the login; with a JSON parameter file (ParametrosJson) as the first
    /// argument it sends the e-mail silently, by the connection the file names or the system's one.
    /// </summary>
    public static class App
    {
        const string ConexaoPadrao = "DSN=RALTERO";

        [STAThread]
        public static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                AbrirTelaDeLogin();
                return 0;
            }

            try
            {
                ParametrosJson parametros = JsonConvert.DeserializeObject<ParametrosJson>(File.ReadAllText(args[0]));

                // Only the recipients given: the exit code tells whether they are valid.
                if (parametros.EhParaVerificarOsDestinatarios())
                    return new Email(parametros.Destinatario, "", "").EhValido() ? 0 : 1;

                CriarServico(parametros.Conexao).SomenteEnviarEmail(parametros);
                return 0;
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
                ex.ApenasGravarErro();
                return 1;
            }
        }

        public static JREnvioEmailServico CriarServico(string conexao)
        {
            return new JREnvioEmailServico(new JREnvioEmailInfra(new BancoDeDadosMySQLServico(string.IsNullOrWhiteSpace(conexao) ? ConexaoPadrao : conexao)));
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static void AbrirTelaDeLogin()
        {
            new Application() { ShutdownMode = ShutdownMode.OnExplicitShutdown };

            try
            {
                new TelaDeLogin(CriarServico(null));
            }
            catch (Exception ex)
            {
                ex.TratarErro();
            }
        }
    }
}
