/*
 * Builds an ordered queue of update utilities from the program list loaded by the base class, then
 * runs them one after another and reports progress. The constructor chooses the queue. It holds
 * either only the "VALLAREN Painel" updater, or every program that
 * ObterSeOProgramaDeveSerAtualizado accepts. Atualizar walks the queue while a UI can poll
 * ObterEtapaAtual, ObterEtapaAtualDetalhada and ObterSeFoiFinalizado. Those methods share
 * _atualizacaoAtual and _erro with the running loop.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Servico;
using JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Servico;
using JRUtilitariosDeInstalacao.Subdominio.JRBackup.Servico;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Servico;
using JRUtilitariosDeInstalacao.Subdominio.ProcessaSys;

namespace JRUtilitariosDeInstalacao.Servico
{
    public class JRUtilitarioAtualizadorServico : JRUtilitarioServico
    {
        /// <summary>
        /// Kept in ProgramasJr order; Atualizar runs the entries in this order and treats the last
        /// one as the end of the whole run.
        /// </summary>
        private List<IUtilitario> _listaAtualizacoes;
        private IUtilitario _atualizacaoAtual;
        private int _totalEtapas;
        /// <summary>
        /// Text shown as the step description while no updater has started; Atualizar replaces it
        /// with the message of any exception it catches.
        /// </summary>
        private string _erro = "Aguarde";

        /// <summary>
        /// ProgramasJr is already filled here, because the base constructor calls
        /// AtualizarListaDeProgramasJR before this body runs.
        /// </summary>
        public JRUtilitarioAtualizadorServico(bool ehParaAtualizarSomenteOPainel)
        {
            if (ehParaAtualizarSomenteOPainel)
                _listaAtualizacoes = ProgramasJr
                    .Where(i => i.DadosDoAplicativo.Nome == "VALLAREN Painel")
                    .Select(i => i.Servico.ObterServicoAtualizacao()).ToList();
            else
                _listaAtualizacoes = ProgramasJr.Where(programa => ObterSeOProgramaDeveSerAtualizado(programa))
                    .Select(programa => programa.Servico.ObterServicoAtualizacao())
                    .ToList();

            // Used as the divisor in TratarProcentagem, so every queued updater weighs the same
            // share of the overall bar.
            _totalEtapas = _listaAtualizacoes.Count;
        }

        private bool ObterSeOProgramaDeveSerAtualizado(ProgramaJR programa)
        {
            // "RALTERO" is queued whatever its status; the other listed names are queued only when
            // marked Desatualizado, and any name not listed, such as MySQL or ODBC, is never
            // queued.
            if (programa.DadosDoAplicativo.Nome == "RALTERO") return true;

            if (programa.Status == EnumStatusProgramaJR.Desatualizado)
                switch (programa.DadosDoAplicativo.Nome)
                {
                    case "VALLAREN SINCRONIZADOR":
                    case "GSNAPI":
                    case "VALLAREN PROCESSASYS":
                    case "VALLAREN Painel":
                    case "VALLAREN BACKUP":
                        return true;
                }

            return false;
        }
        
        public void Atualizar()
        {
            try
            {
                if (MetodosPublicos.ObterSeTemInternet())
                {
                    // Polls once a second: when nothing has started yet, or the current updater
                    // reports done, it starts the first unfinished one. The loop ends when the
                    // last entry is done. An empty queue makes First throw on the first pass, and
                    // that message ends up in _erro.
                    do
                    {
                        if (_atualizacaoAtual == null || _atualizacaoAtual.ObterEstahConluido())
                        {
                            _atualizacaoAtual = _listaAtualizacoes.Where(i => !i.ObterEstahConluido()).First();
                            _atualizacaoAtual.ExecutarEtapas();
                        }
                        System.Threading.Thread.Sleep(TimeSpan.FromSeconds(1));
                    } while (_listaAtualizacoes.Last().ObterEstahConluido() == false);
                }
                else
                {
                    // Raised inside the try so it goes through the same catch, and its message
                    // becomes the description that the progress methods return.
                    throw new Exception("Sem conexao com o Site http://www.fornecedor.example/");
                }
            }
            catch (Exception e)
            {
                CompartilhadoUtilTratarErros.TratarErro(e);
                _erro = e.Message;
            }
        }
       
        /// <summary>
        /// Gives the current updater's own step, with its own text and percentage, rather than the
        /// combined overall figure.
        /// </summary>
        public EtapaUtilitario ObterEtapaAtualDetalhada()
        {
            if (_atualizacaoAtual == null)
                return new EtapaUtilitario(_erro, 0, null, false);
            return _atualizacaoAtual.ObterEtapaAtual();
        }

        public EtapaUtilitario ObterEtapaAtual()
        {
            if (_atualizacaoAtual == null)
                return new EtapaUtilitario(_erro, 0, null, false);

            // Reports "RALTERO" under the display name "VALLAREN Gerente"; the percentage is the
            // overall value from TratarProcentagem.
            return new EtapaUtilitario(
                "Aguarde atualizando o " +
                (_atualizacaoAtual.ObterNome() == "RALTERO" ? "VALLAREN Gerente" : _atualizacaoAtual.ObterNome()),
                TratarProcentagem(_atualizacaoAtual.ObterEtapaAtual().Porcentagem), null, false);
        }

        /// <summary>
        /// Overall progress is (current percentage + 100 per finished updater) / queue size,
        /// truncated. Example: 3 updaters, 1 finished, current at 50 gives (50 + 100) / 3 = 50.
        /// </summary>
        private double TratarProcentagem(double porcentagem)
        {
            var porcentagemJaAtualizada = _listaAtualizacoes.Where(i => i.ObterEstahConluido() == true).Count();
            return Math.Truncate((porcentagem + (porcentagemJaAtualizada * 100)) / _totalEtapas);
        }

        public bool ObterSeFoiFinalizado()
        {
            return _listaAtualizacoes.Last().ObterEstahConluido();
        }
        
        private List<IUtilitario> ObterListaDeAtualizadores()
        {
            return new List<IUtilitario>
            {
                new AtualizadorRALTEROServico(),
                new AtualizadorProcessaSysServico(),
                new AtualizadorBackupJRServico(),
                new AtualizadorGSNAPIServico(),
                new AtualizadorJRSincronizadorServico()
            };
        }
    }
}
