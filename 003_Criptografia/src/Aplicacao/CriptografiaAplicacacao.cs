using Criptografia.Dominio.Entidades;
using Criptografia.Dominio.Interfaces;
using Criptografia.Servico;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Criptografia.Aplicacao
{
    /// <summary>
    /// Classe que faz a manipulação para descriptografar cripto contida no arquivo ".txt"
    /// Arquivo na raiz, mas pode ser no caminho informado
    /// Nomnarquivo da cripto: ConexaoODBC.txt
    /// </summary>
    public class CriptografiaAplicacacao : ICriptografiaAplicacao
    {
        /// <summary>
        /// File path when it contains a dot; otherwise treated as a folder, with or without its
        /// closing backslash, that holds ConexaoODBC.txt.
        /// </summary>
        private string _caminhoDoArquivoCriptografado;
        private readonly ICriptografiaService _criptografiaService = new CriptografiaService();

        public CriptografiaAplicacacao(string caminhoDoArquivoCriptografado)
        {
            _caminhoDoArquivoCriptografado = caminhoDoArquivoCriptografado;
        }

        public CriptografiaAplicacacao()
        {
            _caminhoDoArquivoCriptografado = @".\ConexaoODBC.txt";
        }

        /// <summary>
        /// Null, empty or whitespace input falls back to ConexaoODBC.txt in the current directory
        /// rather than being stored as given.
        /// </summary>
        public void AdicionarCaminho(string caminho)
            => _caminhoDoArquivoCriptografado = string.IsNullOrWhiteSpace(caminho) ? @".\ConexaoODBC.txt" : caminho;

        public void SalvarStringDeConexao(List<ConexaoODBC> conexoes)
        {
            // Each connection becomes exactly one encrypted line, so reading decrypts line by line
            // in the same order.
            SalvarStringNoArquivo(conexoes.Select(i => _criptografiaService.CriptografarString(i.ObterStringCompleta())).ToArray());
        }

        public ConexaoODBC ObterConexaoODBCPadrao()
        {
            // Goes through the same parser as saved lines, so this literal must keep the exact key
            // order and the trailing ";Connection" segment.
            return ConverterStringParaConexaoODBC("nome=RALTERO;server=localhost;Uid=root;Pwd=SUA_SENHA;port=3306;database=raltero;Connection Timeout=30");
        }

        public List<string> ObterListaStringDeConexaoDecifrada()
        {
            var conexoes = ObterConexoesODBCSalvas();
            return conexoes.Select(i => i.ObterStringConexaoOdbc()).ToList();
        }

        public List<ConexaoODBC> ObterConexoesODBCSalvas()
        {
            var strings = ObterListaStringsSalvasDecifradas();
            return strings.Select(i => ConverterStringParaConexaoODBC(i)).ToList();
        }


        private List<string> ObterListaStringsSalvasDecifradas()
        {
            var textoCriptografado = CarregarStringConexaoDoArquivo();

            // A missing file yields null here; both null and an empty file give an empty list
            // instead of an error.
            if (textoCriptografado == null || !textoCriptografado.Any())
                return new List<string>();

            return textoCriptografado.Select(i => _criptografiaService.DescriptografarString(i)).ToList();
        }

        private void SalvarStringNoArquivo(string[] texto)
        {
            // The folder is everything before the last backslash, e.g. "C:\dados\x.txt" gives
            // "C:\dados"; with no backslash Math.Max turns -1 into 0, giving an empty folder and
            // skipping creation.
            var caminho = _caminhoDoArquivoCriptografado.Contains(".") ?
                _caminhoDoArquivoCriptografado.Substring(0, Math.Max(0, _caminhoDoArquivoCriptografado.LastIndexOf('\\'))) :
                _caminhoDoArquivoCriptografado;
            var endereco = _caminhoDoArquivoCriptografado.Contains(".") ?
                _caminhoDoArquivoCriptografado : Path.Combine(caminho, "ConexaoODBC.txt");

            if (!string.IsNullOrEmpty(caminho) && !Directory.Exists(caminho))
                Directory.CreateDirectory(caminho);

            // The handle from File.Create is released before writing, and the whole file is
            // rewritten, never appended.
            File.Create(endereco).Dispose();
            File.WriteAllLines(endereco, texto);
        }

        private string[] CarregarStringConexaoDoArquivo()
        {
            var caminho = _caminhoDoArquivoCriptografado.Contains(".") ?
                _caminhoDoArquivoCriptografado.Substring(0, Math.Max(0, _caminhoDoArquivoCriptografado.LastIndexOf('\\'))) :
                _caminhoDoArquivoCriptografado;

            var endereco = _caminhoDoArquivoCriptografado.Contains(".") ?
                _caminhoDoArquivoCriptografado : Path.Combine(caminho, "ConexaoODBC.txt");

            if (File.Exists(endereco))
            {
                return File.ReadAllLines(endereco);
            }

            return null;
        }

        /// <summary>
        /// Returns the text between the first occurrence of each marker, e.g. "nome=RALTERO;server=..."
        /// with "nome=" and ";server=" gives "RALTERO". Throws if the end marker is missing or comes
        /// before the start.
        /// </summary>
        private string ObterTrechoParametro(string texto, string primeiro, string ultimo)
        {
            var inicio = texto.IndexOf(primeiro) + primeiro.Length;
            var fim = texto.IndexOf(ultimo);

            return texto.Substring(inicio, fim - inicio);
        }

        /// <summary>
        /// Keys must appear in this order: nome, server, Uid, Pwd, port, database, Connection. Note
        /// that port is passed before Uid to the constructor.
        /// </summary>
        private ConexaoODBC ConverterStringParaConexaoODBC(string texto)
        {
            return new ConexaoODBC(ObterTrechoParametro(texto, "nome=", ";server="),
                ObterTrechoParametro(texto, "server=", ";Uid="),
                ObterTrechoParametro(texto, "port=", ";database="),
                ObterTrechoParametro(texto, "Uid=", ";Pwd="),
                ObterTrechoParametro(texto, "Pwd=", ";port="),
                ObterTrechoParametro(texto, "database=", ";Connection"));
        }

    }
}
