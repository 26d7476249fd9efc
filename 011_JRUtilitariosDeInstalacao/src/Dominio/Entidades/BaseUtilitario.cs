/*
 * Shared engine for utilities. ExecutarEtapas asks the subclass whether there is work, takes its
 * step list and runs the steps one after another on a background task. The windows poll the
 * Processando and Concluido flags and the download percentage, which are written by that task and
 * by download callbacks. Subclasses mark the work's start and end with InicioPadrao and FimPadrao.
 */
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Apresentacao;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Dominio.Entidades
{
    public abstract class BaseUtilitario : IUtilitario
    {
        public BaseUtilitario(string nome)
        {
            this.Nome = nome;
        }

        public string Nome { get; private set; }

        public bool Concluido { get; private set; }

        public bool Processando { get; private set; }

        /// <summary>
        /// Overall percentage of the current download. WebClient progress events write it, and
        /// ObterEtapaAtual reads it for download steps.
        /// </summary>
        private double _porcentagemProgressoDownload;
        private List<EtapaUtilitario> _etapas;

        public virtual void ExecutarEtapas()
        {
            VerificarEtapas();
        }

        /// <summary>
        /// Retorna a lista de etapas, que devem ser executadas, no processo de atualização.
        /// </summary>
        public abstract List<EtapaUtilitario> ObterListaDeEtapas();

        protected void VerificarEtapas()
        {
            if (EhParaExecutarEtapas())
            {
                // Null entries are dropped here, so a subclass may return null for steps that do
                // not apply.
                _etapas = ObterListaDeEtapas()
                          .Where(i => i != null)
                          .ToList();

                Task.Run(() => ExecutarTarefasDasEtapas());
            }
        }

        public abstract bool EhParaExecutarEtapas();

        /// <summary>
        /// Repeatedly runs the first pending step, and each step stops being pending after it runs,
        /// so the list is walked in order. The loop stops once Concluido is true. A failed step can
        /// set it, FimPadrao called inside a step can set it, and any exception sets it and is
        /// passed to TratarErro.
        /// </summary>
        private void ExecutarTarefasDasEtapas()
        {
            try
            {

                do
                {
                    EtapaUtilitario etapa = _etapas
                                            .Where(i => i != null && i.Pendente)
                                            .FirstOrDefault();

                    etapa.ExecutarEtapa();

                    if (etapa.Erro != null)
                        this.Concluido = true;

                    Thread.Sleep(1);
                } while (!this.Concluido);
            }
            catch (Exception e)
            {
                this.Concluido = true;
                CompartilhadoUtilTratarErros.TratarErro(e);
            }
        }

        public EtapaUtilitario ObterEtapaAtual()
        {
            // Placeholder returned when the list does not exist yet or when no step is pending.
            EtapaUtilitario etapa = new EtapaUtilitario("Aguarde", 0d, null);

            if (_etapas == null)
                return etapa;

            EtapaUtilitario etapaAtual = _etapas.Where(i => i.Pendente).FirstOrDefault();
            EtapaUtilitario ultimaEtapa = etapaAtual ?? _etapas.LastOrDefault();

            if (etapaAtual == null)
                return etapa;


            // Download steps report the live download percentage instead of their fixed one.
            if (etapaAtual.EtapaDeDownload)
            {
                etapaAtual.Porcentagem = _porcentagemProgressoDownload;
                return etapaAtual;
            }
            else
            {
                return etapaAtual;
            }
        }

        protected abstract void BaixarArquivosTemporarios();

        protected void BaixarArquivos(string urlDeDownload,
                                      string caminhoDestinoProDownload,
                                      double percentualConcluidoAoFinalizar,
                                      double valorIncial = 0)
        {

            WebClient client = new WebClient();
            try
            {
                // The destination must contain a backslash. The folder up to the last backslash is
                // created when missing.
                VerificarPastaDeDownload(caminhoDestinoProDownload.Substring(0, caminhoDestinoProDownload.LastIndexOf("\\")));

                VerificarArquivoAntesDoDownload(caminhoDestinoProDownload);

                client.DownloadProgressChanged += (e, s) =>
                  {
                      // Maps this file's 0–100 progress into a slice of the overall bar. With 50%
                      // received, percentualConcluidoAoFinalizar 40 and valorIncial 20, the bar
                      // shows 50 × 0.4 = 20, plus 20, which gives 40.
                      _porcentagemProgressoDownload = Convert.ToInt16(s.ProgressPercentage * (percentualConcluidoAoFinalizar / 100d)) + valorIncial;
                  };

                client.DownloadFileTaskAsync(new Uri(urlDeDownload), caminhoDestinoProDownload).Wait();
            }
            catch (UriFormatException)
            {
                throw new UriFormatException("Endereço do download inválido, ou não disponível." +
                    "\nEndereço: " + (string.IsNullOrWhiteSpace(urlDeDownload) ? "está vazio ou nulo" : urlDeDownload));
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        protected void InicioPadrao()
        {
            this.Processando = true;

            Thread.Sleep(1);
        }

        protected virtual void FimPadrao()
        {
            // Waits one second, then clears Processando and sets Concluido, which ends the step
            // loop and the windows' polling.
            Thread.Sleep(TimeSpan.FromSeconds(1));

            this.Processando = false;
            this.Concluido = true;
        }

        private void VerificarArquivoAntesDoDownload(string caminho)
        {
            if (System.IO.File.Exists(caminho))
                System.IO.File.Delete(caminho);
        }

        private void VerificarPastaDeDownload(string caminho)
        {
            if (!System.IO.Directory.Exists(caminho))
            {
                System.IO.Directory.CreateDirectory(caminho);
            }
        }

        protected void VerificarInstalacao(IUtilitario utilitario)
        {
            // Opens the update window modally only when the given utility has work to do. The
            // window then starts the steps itself.
            if (utilitario.EhParaExecutarEtapas())
            {
                AtualizadorPadrao atualizador = new AtualizadorPadrao(utilitario);

                atualizador.ShowDialog();

            }
        }

        public string ObterNome() => this.Nome;

        public bool ObterEstahConluido() => this.Concluido;

        public bool ObterEstahProcessando() => this.Processando;
    }
}
