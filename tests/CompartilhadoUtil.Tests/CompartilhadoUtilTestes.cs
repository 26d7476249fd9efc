/*
 * Exercises the shared helpers: conversion of version text, turning a JSON list of connections
 * into an encrypted file and a connection-string file, zip extraction, moving, renaming and
 * deleting folders, and comparing assembly versions. Each test works in its own temporary folder.
 * Paths are built by plain concatenation, ending in a backslash.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Compartilhado.Servicos;
using Compartilhado.Util;
using Criptografia.Aplicacao;
using Xunit;

namespace CompartilhadoUtil.Tests
{
    /// <summary>The program joins paths with "\": run under MONO_IOMAP=all (scripts/test.sh sets it).</summary>
    public class CompartilhadoUtilTestes
    {
        /// <summary>
        /// The GUID in "N" form gives each test a folder of its own. The trailing backslash lets
        /// callers append file names directly.
        /// </summary>
        private static string NovaPasta() => Path.Combine(Path.GetTempPath(), "compartilhado" + Guid.NewGuid().ToString("N")) + "\\";

        [Fact]
        public void ConverterTextoParaVersao()
        {
            Assert.Equal(new Version(2, 10, 3, 0), "2.10.3".ConverterTextoParaVersao());
            // Text with letters still converts. The expected parts are exactly the ones asserted
            // here.
            Assert.Equal(new Version(1, 0, 65, 0), "1.0a".ConverterTextoParaVersao());
            Assert.Equal(new Version(86, 1, 2, 0), "v1.2".ConverterTextoParaVersao());
            // Empty text gives null rather than throwing.
            Assert.Null("".ConverterTextoParaVersao());
        }

        [Fact]
        public void JsonDeConexoesViraArquivoCriptoEDbConnection()
        {
            var pasta = NovaPasta();
            Directory.CreateDirectory(pasta);
            var json = pasta + "conexoes.json";
            File.WriteAllText(json, "[\n\t{\"Nome\":\"RALTERO\",\"Servidor\":\"srv\",\"Porta\":\"3307\",\"Usuario\":\"jr\",\"Senha\":\"segredo\",\"Banco\":\"raltero\"}\n]");
            // Only the JSON path is passed, yet ConexaoODBC.txt and dbconnection.txt are read from
            // pasta afterwards, so pasta is made the current folder first.
            Directory.SetCurrentDirectory(pasta);

            UtilCriptografia.ConverterJsonParaArquivoCripto(json);
            UtilCriptografia.CriarArquivoDBConnection();

            // The password from the JSON must not appear in the encrypted file.
            Assert.DoesNotContain("segredo", File.ReadAllText(pasta + "ConexaoODBC.txt"));
            var conexao = new CriptografiaAplicacacao(pasta + "ConexaoODBC.txt").ObterConexoesODBCSalvas().Single();
            Assert.Equal("RALTERO", conexao.Nome);
            Assert.Equal("3307", conexao.Porta);
            // Each JSON field lands in the string: Servidor to server, Usuario to Uid, Senha to
            // Pwd, Porta to port and Banco to database.
            Assert.Equal("server=srv;Uid=jr;Pwd=segredo;port=3307;database=raltero;", File.ReadAllLines(pasta + "dbconnection.txt").Single());
        }

        [Fact]
        public void ExtrairArquivoZipCriaAsPastasESubstituiArquivos()
        {
            var pasta = NovaPasta();
            var zip = pasta + "pacote.zip";
            Directory.CreateDirectory(pasta);
            using (var arquivo = ZipFile.Open(zip, ZipArchiveMode.Create))
            {
                // A name ending in "/" is a directory entry with no content; the last assert
                // expects it to become an empty folder.
                arquivo.CreateEntry("vazia/");
                using (var escrita = new StreamWriter(arquivo.CreateEntry("bin/sub/app.txt").Open())) escrita.Write("novo");
            }
            var destino = pasta + "destino\\";
            // A file with "velho" already sits where the zip's entry goes, so extraction has to
            // overwrite it.
            UtilTratarArquivos.CriarArquivoDeTexto(destino + "bin\\sub\\", "app.txt", new List<string> { "velho" });

            UtilTratarArquivos.ExtrairArquivoZip(zip, destino);

            Assert.Equal("novo", File.ReadAllText(destino + "bin\\sub\\app.txt"));
            Assert.True(Directory.Exists(destino + "vazia"));
        }

        [Fact]
        public void MoverPastaLevaAArvoreEExcluirPastaApaga()
        {
            var pasta = NovaPasta();
            // The file is created as "x" but read later as x.txt. The destination already holds
            // x.txt with "antigo", which the move must replace.
            UtilTratarArquivos.CriarArquivoDeTexto(pasta + "origem\\a\\", "x", new List<string> { "1", "2" });
            UtilTratarArquivos.CriarArquivoDeTexto(pasta + "destino\\a\\", "x.txt", new List<string> { "antigo" });

            UtilTratarArquivos.MoverPasta(pasta + "origem\\", pasta + "destino\\").Wait();

            Assert.Equal(new List<string> { "1", "2" }, UtilTratarArquivos.ObterLinhasDeUmArquivoDeTexto(pasta + "destino\\a\\x.txt"));
            // After the move the source file is gone, and reading a missing file gives an empty
            // list rather than an error.
            Assert.Empty(UtilTratarArquivos.ObterLinhasDeUmArquivoDeTexto(pasta + "origem\\a\\x.txt"));

            // Renamed to a full file path in a folder that does not exist yet.
            UtilTratarArquivos.RenomearArquivo(new FileInfo(pasta + "destino\\a\\x.txt"), pasta + "novo\\y.txt");
            Assert.Equal(new List<string> { "1", "2" }, UtilTratarArquivos.ObterLinhasDeUmArquivoDeTexto(pasta + "novo\\y.txt"));

            // The whole temporary tree is removed, including the folder itself.
            UtilTratarArquivos.ExcluirPasta(pasta).Wait();
            Assert.False(UtilTratarArquivos.ObterSeArquivoOUPastaExiste(pasta));

            // A file of a higher major version is newer, whatever its minor version (13.0 over 2.x).
            Directory.CreateDirectory(pasta + "instalado");
            Directory.CreateDirectory(pasta + "baixado");
            // Both assemblies are copied under the same name, x.dll, so only their version data
            // differ. The second argument of the check is the installed folder, not a file.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "xunit.core.dll"), pasta + "instalado\\x.dll");
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Newtonsoft.Json.dll"), pasta + "baixado\\x.dll");
            Assert.True(UtilTratarArquivos.ObterSeArquivoEhMaisAtualizado(new FileInfo(pasta + "baixado\\x.dll"), pasta + "instalado\\"));
        }
    }
}
