/*
 * Checks that connections saved through the encryption layer come back decrypted, in order and
 * with their connection strings. It also covers the different path forms the file can be given: a
 * folder, the folder without its closing separator, a file, or an empty path meaning the current
 * folder. It then checks that the start window's engine deletes and replaces saved connections by
 * rewriting the file. Last, it tests a live login against MySQL with right and wrong passwords.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Criptografia.Aplicacao;
using Criptografia.Apresentacao;
using Criptografia.Dominio.Entidades;
using MySql.Data.MySqlClient;
using Xunit;

namespace Criptografia.Tests
{
    public class CriptografiaTestes
    {
        /// <summary>
        /// A GUID per test keeps the saved files apart; the trailing separator marks the path as a
        /// folder.
        /// </summary>
        private static string NovaPasta() => Path.Combine(Path.GetTempPath(), "cripto" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;

        /// <summary>
        /// Each connection's server and database carry its name, so a decrypted string shows which
        /// entry it came from.
        /// </summary>
        private static ConexaoODBC Conexao(string nome) => new ConexaoODBC(nome, "servidor-" + nome, "3306", "usuario", "senha", "banco" + nome);

        [Fact]
        public void ConexoesSalvasNumaPastaSaoLidasDeVoltaDecifradas()
        {
            var pasta = NovaPasta();
            // Given a folder, the class saves to ConexaoODBC.txt inside it, which is the file read
            // next.
            new CriptografiaAplicacacao(pasta).SalvarStringDeConexao(new List<ConexaoODBC> { Conexao("A"), Conexao("B") });

            var arquivo = File.ReadAllText(pasta + "ConexaoODBC.txt");
            Assert.DoesNotContain("servidor-A", arquivo);

            var lidas = new CriptografiaAplicacacao(pasta).ObterConexoesODBCSalvas();
            Assert.Equal(new[] { "A", "B" }, lidas.Select(i => i.Nome));
            // The list keeps the saved order, so index 1 is B, and its fields are laid out as
            // server, Uid, Pwd, port and database.
            Assert.Equal("server=servidor-B;Uid=usuario;Pwd=senha;port=3306;database=bancoB;", lidas[1].ObterStringConexaoOdbc());
            // The same folder named without its closing separator.
            Assert.Equal(2, new CriptografiaAplicacacao(pasta.TrimEnd(Path.DirectorySeparatorChar)).ObterConexoesODBCSalvas().Count);

            // An empty path stands for the file in the current folder.
            Directory.SetCurrentDirectory(pasta);
            var padrao = new CriptografiaAplicacacao(pasta + "outro.txt");
            padrao.AdicionarCaminho("");
            padrao.SalvarStringDeConexao(new List<ConexaoODBC> { Conexao("C") });
            // The parameterless constructor reads the current folder's file, so finding "C" there
            // shows the save ignored outro.txt.
            Assert.Equal("C", new CriptografiaAplicacacao().ObterConexoesODBCSalvas().Single().Nome);
        }

        [Fact]
        public void ArquivoAusenteDaListaVazia()
        {
            // The folder is never created; a missing file gives an empty list instead of an
            // exception.
            Assert.Empty(new CriptografiaAplicacacao(NovaPasta() + "nada.txt").ObterConexoesODBCSalvas());
        }

        [Fact]
        public void ExcluirEAvancarDaInstalacaoRegravamOArquivo()
        {
            var arquivo = NovaPasta() + "conexoes.txt";
            Directory.CreateDirectory(Path.GetDirectoryName(arquivo));
            new CriptografiaAplicacacao(arquivo).SalvarStringDeConexao(new List<ConexaoODBC> { Conexao("A"), Conexao("B"), Conexao("C") });

            // The engine is reused, but each check opens a new one on the same file, so the
            // asserts see what was written to disk.
            var motor = new MotorJanelaInicialCripto(arquivo);
            // The index is zero-based, so B is the one removed.
            motor.ExcluirConexao(1);
            Assert.Equal(new[] { "A", "C" }, new MotorJanelaInicialCripto(arquivo).ObterConexoes().Select(i => i.Nome));

            // ConexaoDeInstalacao (Avançar) grava só a conexão preenchida na tela.
            motor.SalvarConexao(Conexao("D"));
            Assert.Equal(new[] { "D" }, new MotorJanelaInicialCripto(arquivo).ObterConexoes().Select(i => i.Nome));
        }

        /// <summary>Needs MYSQL_CONEXAO pointing at the private MariaDB (scripts/test.sh sets it).</summary>
        [Fact]
        public void TestarConexaoComOBanco()
        {
            // MYSQL_CONEXAO is parsed into its parts, so the test connection uses the same server,
            // port and user.
            var banco = new MySqlConnectionStringBuilder(Environment.GetEnvironmentVariable("MYSQL_CONEXAO"));
            var motor = new MotorJanelaInicialCripto(NovaPasta());
            var conexao = new ConexaoODBC("teste", banco.Server, banco.Port.ToString(), banco.UserID, banco.Password, "raltero");

            // Success here only means no exception is thrown.
            motor.TestarConexaoComOBanco(conexao.ObterStringConexaoOdbcParaTeste());

            var errada = new ConexaoODBC("teste", banco.Server, banco.Port.ToString(), banco.UserID, banco.Password + "x", "raltero");
            // Adding "x" to the password makes the login fail, and the failure must come out as a
            // MySqlException rather than being swallowed.
            Assert.Throws<MySqlException>(() => motor.TestarConexaoComOBanco(errada.ObterStringConexaoOdbcParaTeste()));
        }
    }
}
