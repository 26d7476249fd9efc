/*
 * Connects this library to one shared CriptografiaAplicacacao instance that reads and saves ODBC
 * connection settings. A stored connection can be loaded, written out as a dbconnection.txt
 * holding its ODBC connection string, or imported from a JSON list that is passed to the service
 * for saving.
 */
using Compartilhado.Servicos;
using Criptografia.Aplicacao;
using Criptografia.Dominio.Entidades;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;

namespace Compartilhado.Util
{
    public class UtilCriptografia
    {
        /// <summary>
        /// Every load goes through this one instance, which is first given the path to read.
        /// </summary>
        public static CriptografiaAplicacacao _servico = new CriptografiaAplicacacao();

        public static ConexaoODBC ObterConexaoBanco(string caminho = @".\ConexaoODBC.txt")
        {
            _servico.AdicionarCaminho(caminho);
            // Returns only the first saved connection, or the default value when none is saved.
            return _servico.ObterConexoesODBCSalvas().FirstOrDefault();
        }

        public static void CriarArquivoDBConnection(string caminho = @".\")
        {
            string conteudoDBConnection = ObterConexaoBanco(caminho+"ConexaoODBC.txt").ObterStringConexaoOdbc();
            UtilTratarArquivos.CriarArquivoDeTexto(caminho, "dbconnection.txt", new List<string>() { conteudoDBConnection });
        }

        public static void CriarArquivoDBConnection(List<ConexaoODBC> conexoes) => _servico.SalvarStringDeConexao(conexoes);

        public static void ConverterJsonParaArquivoCripto(string arquivo)
        {
            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(arquivo))
            {
                List<ConexaoODBC> conexoes = ObterParamentrosJson(arquivo);
                CriarArquivoDBConnection(conexoes);
            }
        }

        private static List<ConexaoODBC> ObterParamentrosJson(string arquivo)
        {
            // Reads the file in the system's default code page, joins the lines and drops tabs,
            // then converts the text to UTF-8 before parsing it into a list of connections.
            string json = string.Join("",System.IO.File.ReadLines(arquivo,System.Text.Encoding.Default)).Replace("\t","");
            byte[] buffer = System.Text.Encoding.Default.GetBytes(json);
            json = System.Text.Encoding.UTF8.GetString(System.Text.Encoding.Convert(System.Text.Encoding.Default,System.Text.Encoding.UTF8,buffer));
            return JsonConvert.DeserializeObject<List<ConexaoODBC>>(json);

        }
    }
}
