/*
 * Looks up, within the constructor, the processing status of a file already sent under a protocol.
 * It exposes the status code and message and records them in the selected database.
 */
using System;
using System.Linq;
using BancoDeDados;
using BancoDeDados.POCO;
using BancoDeDados.Interfaces;
using EnvioDeArquivosXML.Base;

namespace EnvioDeArquivosXML
{
    public class ConsultaProtocolo : EnvioArquivos
    {
        private readonly IBancoExtensao _ecfDataBaseODBC;
        private string _tipoConexao;

        public int codigoSituacao { get; private set; }

        public string mensagem { get; private set; }

        /// <summary>
        /// tipoConexao picks the database: "RALTERO" uses RALTERO_Banco, any other value
        /// ECF_Banco.
        /// </summary>
        public ConsultaProtocolo(string tipoConexao, string caminhoArquivo, string protocolo) : base(caminhoArquivo)
        {
            if (tipoConexao == "RALTERO")
            {
                _ecfDataBaseODBC = new RALTERO_Banco();
            }
            else
            {
                _ecfDataBaseODBC = new ECF_Banco();
            }

            _tipoConexao = tipoConexao;
            _registrosEmpresa = _ecfDataBaseODBC.Empresa_SelecaoRegistro("").FirstOrDefault();

            // No company record stops construction before any certificate or network work.
            if (_registrosEmpresa == null)
                throw new Exception("Empresa não configurada no sistema VALLAREN.");

            // The certificate is chosen before the query.
            _CertificadoDigital = SelecionarCertificadoDigital(false);

            // On failure codigoSituacao stays 0, mensagem stays null, and nothing is recorded.
            if (ConsultarArquivo(protocolo))
            {
                codigoSituacao = Retorno.SituacaoProcessamentoCodigo;
                mensagem = Retorno.Mensagem;
                _ecfDataBaseODBC.Protocolo_Consulta(protocolo, Retorno.SituacaoProcessamentoCodigo, Retorno.Mensagem);
            }
        }
    }
}
