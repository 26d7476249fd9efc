using System.Linq;
using BancoDeDados;
using BancoDeDados.Interfaces;
using BancoDeDados.POCO;
using UtilTratarErros.Dominio.Entidades;
using UtilTratarErros.Servico;

namespace EnvioDeArquivosXML.Base
{
    /// <summary>
    /// Registra no servidor de logs da JR (e no arquivo de log) a mensagem de erro do fisco sobre
    /// um arquivo do Bloco X, com os dados da empresa, a série da impressora e o credenciamento.
    /// </summary>
    public class JRLogController
    {
        private readonly string _serieImpressora;
        private readonly string _mensagem;
        private readonly string _conexao;
        private readonly string _numeroCredenciamento;

        public JRLogController(string serieImpressora, string mensagem, string conexao, string numeroCredenciamento)
        {
            _serieImpressora = serieImpressora;
            _mensagem = mensagem;
            _conexao = conexao;
            _numeroCredenciamento = numeroCredenciamento;
        }

        public void EnviarErro()
        {
            Empresa empresa;
            using (IBancoExtensao banco = _conexao == "RALTERO" ? (IBancoExtensao)new RALTERO_Banco() : new ECF_Banco())
                empresa = banco.Empresa_SelecaoRegistro("")?.FirstOrDefault() ?? new Empresa();

            ClienteLog cliente = new ClienteLog(empresa.Fantasia, empresa.Razaosocial, empresa.Cidade, empresa.CNPJ_CPF, empresa.IE_RG,
                _numeroCredenciamento, _serieImpressora);
            new UtilTratarErrosServico(new DadosDoAplicativo("PAFECF_EnvioXML", typeof(JRLogController).Assembly.GetName().Version.ToString()), cliente)
                .SomenteGravarErro(new SomenteGravarException("Bloco X: " + _mensagem));
        }
    }
}
