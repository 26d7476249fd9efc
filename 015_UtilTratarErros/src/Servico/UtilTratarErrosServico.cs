/*
 * Routes exceptions by their exact runtime type: some are only shown in a message box, some are
 * only logged, cancellations are ignored and all others are shown and then logged. Logging builds
 * one LogDeErro through AdaptadorLogErro and hands it to each sink created by the constructor, in
 * list order. The type lists are matched with List.Contains on GetType, so a subclass of a listed
 * type falls into the default branch.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using UtilTratarErros.Dominio.Adaptadores;
using UtilTratarErros.Dominio.Constantes;
using UtilTratarErros.Dominio.Entidades;
using UtilTratarErros.Dominio.Interfaces;
using UtilTratarErros.Infra;

namespace UtilTratarErros.Servico
{
    public class UtilTratarErrosServico
    {
        private readonly DadosDoAplicativo _aplicativo;
        private readonly ClienteLog _cliente;
        private readonly List<IUtilTratarErrosInfra> _listaDeInfra;
        
        /// <summary>
        /// Registers the API sink and the file sink that uses the relative LOGERRO folder.
        /// </summary>
        public UtilTratarErrosServico(DadosDoAplicativo aplicativo, ClienteLog cliente = null)
        {
            _aplicativo = aplicativo;
            _cliente = cliente;
            _listaDeInfra = new List<IUtilTratarErrosInfra>
            {
                new ApiLogInfra(),
                new ArquivoDeLogInfra()
            };
        }

        /// <summary>
        /// Adds a third sink at caminhoDeLog, so each logged error goes to both file locations and
        /// to the API once.
        /// </summary>
        public UtilTratarErrosServico(DadosDoAplicativo aplicativo, string caminhoDeLog, ClienteLog cliente = null)
        {
            _aplicativo = aplicativo;
            _cliente = cliente;
            _listaDeInfra = new List<IUtilTratarErrosInfra>
            {
                new ApiLogInfra(),
                new ArquivoDeLogInfra(),
                new ArquivoDeLogInfra(caminhoDeLog)
            };
        }

        private readonly List<Type> _listaDeExcecoesQueSoMandamMensagem = new List<Type>
        {
            typeof(UnauthorizedAccessException),
            typeof(AlertaException),
            typeof(RetornoErro)
        };
        private readonly List<Type> _listaDeExcecoesQueSoGravanLogEEnviamParaACentral = new List<Type>
        {
            typeof(SomenteGravarException)
        };
        private readonly List<Type> _listaDeExcecoesDeCancelamento = new List<Type>
        {
            typeof(OperationCanceledException)
        };

        /// <summary>
        /// Handles each exception in list order; a null list throws.
        /// </summary>
        public void TratarException(List<Exception> erros) => erros.ForEach(erro => TratarException(erro));
        public void TratarException(Exception erro)
        {
            // Drops null errors, messages that are empty or only whitespace, and exactly
            // OperationCanceledException. TaskCanceledException is a subclass, so it does not
            // match here and is shown and logged.
            if(erro == null || String.IsNullOrWhiteSpace(erro.Message) || _listaDeExcecoesDeCancelamento.Contains(erro.GetType()))
                return;

            if (_listaDeExcecoesQueSoGravanLogEEnviamParaACentral.Contains(erro.GetType()))
            {
                GravarErro(erro);
            }
            else if (_listaDeExcecoesQueSoMandamMensagem.Contains(erro.GetType()))
            {
                SomenteExibirMensagemDoErro(erro);
            }
            else
            {
                // MessageBox.Show blocks until the user closes the box, so the error is logged
                // only after that.
                TratarExcecao(erro);
                GravarErro(erro);
            }
        }

        public void SomenteGravarErro(Exception erro) => GravarErro(erro);
        public void SomenteGravarErro(List<Exception> erros) => erros.ForEach(erro => SomenteGravarErro(erro));

        public void SomenteExibirMensagemDoErro(Exception erro) => MessageBox.Show(erro.Message, "Alerta", MessageBoxButton.OK, MessageBoxImage.Information);
        public void SomenteExibirMensagemDoErro(List<Exception> erros) => erros.ForEach(erro => SomenteExibirMensagemDoErro(erro));


        private void GravarErro(Exception erro)
        {
            LogDeErro log = AdaptadorLogErro.ObterLogDeErro(_aplicativo, _cliente, erro);
            if(log != null)
                _listaDeInfra.ForEach(i => i.RegistrarLog(log));
        }

        private void TratarExcecao(Exception erro)
        {
            var camadaErro = TratarCamadasDeErro(erro);

            // A period is added after the message, so the message 'Falha' is shown as 'ERRO:
            // Falha.'
            MessageBox.Show($"ERRO: {erro.Message}." + (String.IsNullOrWhiteSpace(camadaErro) ? "" : "\n" + camadaErro), "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
        }

        private string TratarCamadasDeErro(Exception erro)
        {
            if (erro.InnerException == null)
                return "";
            else
                return TratarCamadasDeErro(erro.InnerException);
        }
    }
}
