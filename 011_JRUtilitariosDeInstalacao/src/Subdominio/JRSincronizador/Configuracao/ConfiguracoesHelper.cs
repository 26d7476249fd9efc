/*
 * Reads and writes the sincronizador configuration as a three-line text file, .\Config.ini,
 * resolved against the current working directory. The lines hold server, port and path, in that
 * order. Reading falls back to the defaults localhost, 9595 and "/api/v1/" when the file is
 * missing or has fewer than three lines. TestarGSNAPI checks that the server responds over HTTP.
 */
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Configuracao.Dominio;
using System;
using System.IO;
using System.Net.Http;
using static Compartilhado.Servicos.UtilTratarArquivos;

namespace JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Configuracao
{
    public class ConfiguracoesHelper
    {
        public static ConfiguracaoJRSincronizador ObterConfiguracaoDoArquivoLocal()
        {
            var configuracao = new ConfiguracaoJRSincronizador();

            if(ObterSeArquivoOUPastaExiste(@".\Config.ini"))
            {
                string[] linhas = File.ReadAllLines(@".\Config.ini");
                // Checks that indexes 0 to 2 exist before using them. A file with only two lines
                // therefore yields the defaults, while lines after the third are ignored.
                for(int posicao = 0; posicao <= 2; posicao++)
                {
                    if(posicao >= linhas.Length || linhas[posicao] == null)
                        return configuracao;
                }
                configuracao = new ConfiguracaoJRSincronizador(linhas[0], linhas[1], linhas[2]);
            }

            return configuracao;
        }

        public static void SalvarConfiguracaoDoArquivoLocal(ConfiguracaoJRSincronizador configuracao)
        {
            // The false argument overwrites the file instead of appending to it, so it always
            // holds exactly the three current lines.
            using(StreamWriter writer = new StreamWriter(@".\Config.ini", false))
            {
                writer.WriteLine(configuracao.Servidor);
                writer.WriteLine(configuracao.Porta);
                writer.WriteLine(configuracao.Caminho);
            }
        }

        /// <summary>
        /// Builds its own address with plain http and the fixed path "/api/v1/empresa", ignoring
        /// Caminho and the https rule in the URL property. It returns true or throws and never
        /// returns false.
        /// </summary>
        public static bool TestarGSNAPI(ConfiguracaoJRSincronizador configuracao)
        {
            HttpClient client = new HttpClient()
            {
                BaseAddress = new Uri("http://" + configuracao.Servidor + ":" + configuracao.Porta + "/api/v1/empresa")
            };

            // .Result blocks the calling thread, which is the dialog's UI thread, until the
            // response arrives. Connection failures surface as an AggregateException.
            var response = client.GetAsync( client.BaseAddress).Result;

            if(!response.IsSuccessStatusCode)
                throw new Exception(response.ToString());

            return true;
        }
    }
}
