/*
 * Sits between the windows and the application layer and holds the current list of connections. It
 * opens the connection dialog for add and edit and writes the whole list back after each change.
 * ObterConexoes replaces Conexoes with a fresh read, so index-based edit and delete expect indices
 * taken from the latest read. A dialog closed without saving is signalled by throwing an
 * exception.
 */
using System.Collections.Generic;
using System.Data.Common;
using Criptografia.Aplicacao;
using Criptografia.Dominio.Entidades;
using Criptografia.Dominio.Interfaces;
using MySql.Data.MySqlClient;

namespace Criptografia.Apresentacao
{
    public class MotorJanelaInicialCripto
    {
        private readonly ICriptografiaAplicacao _criptografiaAplicacao;

        public List<ConexaoODBC> Conexoes { get; private set; }

        /// <summary>
        /// With no argument the file is read from the working folder.
        /// </summary>
        public MotorJanelaInicialCripto(string caminhoDoArquivo = @".\ConexaoODBC.txt")
        {
            _criptografiaAplicacao =  new CriptografiaAplicacacao(caminhoDoArquivo);
            ObterConexoes();
        }
        public List<ConexaoODBC> ObterConexoes()
        {
            Conexoes = _criptografiaAplicacao.ObterConexoesODBCSalvas();

            return Conexoes;
        }

        public void AdicionarConexao()
        {
            var jConexao = new JanelaConexao(this, _criptografiaAplicacao.ObterConexaoODBCPadrao());
            jConexao.ShowDialog();

            // A null Conexao means the dialog closed without a valid save; the list is left
            // unchanged.
            if (jConexao.Conexao == null) throw new System.Exception("Operação Cancelada");

            Conexoes.Add(jConexao.Conexao);
            SalvarConexao();
        }

        public void EditarConexao(int index)
        {
            // index must fall within Conexoes, or the list indexer throws
            // ArgumentOutOfRangeException.
            var jConexao = new JanelaConexao(this, Conexoes[index]);
            jConexao.ShowDialog();

            if (jConexao.Conexao == null) throw new System.Exception("Operação Cancelada");

            Conexoes[index] = jConexao.Conexao;
            SalvarConexao();
        }
        public void SalvarConexao()
        {
            _criptografiaAplicacao.SalvarStringDeConexao(Conexoes);
        }
        public void SalvarConexao(ConexaoODBC conexao)
        {
            // Passes a list holding only this connection rather than Conexoes.
            _criptografiaAplicacao.SalvarStringDeConexao(new List<ConexaoODBC> { conexao});
        }

        public void ExcluirConexao(int index)
        {
            Conexoes.RemoveAt(index);
            
            _criptografiaAplicacao.SalvarStringDeConexao(Conexoes);
        }



        public void TestarConexaoComOBanco(string conexao)
        {
            // Opens and closes a MySqlConnection; an exception from Open is not caught here but
            // goes back to the window, which shows it.
            var conn = new MySqlConnection(conexao);

            conn.Open();
            conn.Close();

        }

    }


}
