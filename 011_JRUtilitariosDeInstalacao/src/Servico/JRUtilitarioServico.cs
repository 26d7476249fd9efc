/*
 * Loads the list of known programs from the GSNAPI service and attaches to each one the utility
 * service that matches its name. It also stores the installer list in the static
 * ConstantesJRUtilitario.ListaDeInstaladores, where installer URLs are later looked up. The
 * constructor does this load at once, so every instance, including JRUtilitarioAtualizadorServico,
 * starts with ProgramasJr filled.
 */
using System.Collections.Generic;
using System.Linq;
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.GSNAPI.Servico;
using JRUtilitariosDeInstalacao.Subdominio.JRBackup.Servico;
using JRUtilitariosDeInstalacao.Subdominio.JRPainel.Servico;
using JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Servico;
using JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Servico;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Servico;
using JRUtilitariosDeInstalacao.Subdominio.MySQL;
using JRUtilitariosDeInstalacao.Subdominio.ODBC;
using JRUtilitariosDeInstalacao.Subdominio.ProcessaSys.Servico;
using IntegracaoGSNAPI.Dominio.Entidades;
using IntegracaoGSNAPI.Dominio.Interfaces;
using IntegracaoGSNAPI.Servico;
using UtilTratarErros.Dominio.Entidades;

namespace JRUtilitariosDeInstalacao.Servico
{
    public class JRUtilitarioServico
    {
        private readonly IGSNAPIServico _GSNAPIServico;
        /// <summary>
        /// Replaced as a whole on each call to AtualizarListaDeProgramasJR; never null after
        /// construction, since the fallback path also assigns it.
        /// </summary>
        public IEnumerable<ProgramaJR> ProgramasJr;

        public JRUtilitarioServico()
        {
            _GSNAPIServico = new GSNAPIServico();
            AtualizarListaDeProgramasJR();
        }

        public void AtualizarListaDeProgramasJR()
        {
            try
            {
                // Assigned before the installer list is fetched. If that second call fails, the
                // catch below still replaces this list with the RALTERO-only fallback.
                ProgramasJr = _GSNAPIServico.ObterListaDeAplicativosJR().Select(i => new ProgramaJR(i)).ToList();
                ConstantesJRUtilitario.ListaDeInstaladores = _GSNAPIServico.ObterListaDeInstaladores();
            }
            catch (RetornoErro e)
            {
                // A RetornoErro propagates to the caller, so it skips the fallback list.
                throw e;
            }
            catch (System.Exception)
            {
                // On any other failure only RALTERO is offered, so the tool can still manage its
                // own main program offline.
                ProgramasJr = new List<ProgramaJR>()
                {
                    new ProgramaJR(new Aplicativo("RALTERO"))
                };
            }
            
            // Runs on both the fetched list and the fallback list.
            foreach (var programa in ProgramasJr)
                ObterServicoDeInstalacao(programa);
        }

        private void ObterServicoDeInstalacao(ProgramaJR programa)
        {
            // Matching is exact and case-sensitive; a program whose name has no case here gets no
            // service attached.
            switch (programa.DadosDoAplicativo.Nome)
            {
                case "VALLAREN BACKUP":
                    programa.AdicionarServico(new UtilitarioBackupJRServico());
                    break;
                case "GSNAPI":
                    programa.AdicionarServico(new UtilitarioGSNAPIServico());
                    break;
                case "VALLAREN SINCRONIZADOR":
                    programa.AdicionarServico(new UtilitarioJRSincronizadorServico());
                    break;
                case "VALLAREN SERVIÇO IMPRESSÃO":
                    programa.AdicionarServico(new UtilitarioJRServicoDeImpressaoServico());
                    break;
                case "VALLAREN PROCESSASYS":
                    programa.AdicionarServico(new UtilitarioProcessaSysServico());
                    break;
                case "VALLAREN PDV ECF":
                    programa.AdicionarServico(new UtilitarioJRPDVECFServico());
                    break;
                case "VALLAREN PDV NFCE":
                    programa.AdicionarServico(new UtilitarioJRPDVNFCEServico());
                    break;
                case "RALTERO":
                    programa.AdicionarServico(new UtilitarioRALTEROServico());
                    break;
                case "MySQL":
                    programa.AdicionarServico(new UtilitarioMySQLServico());
                    break;
                case "ODBC":
                    programa.AdicionarServico(new UtilitarioODBCServico());
                    break;
                case "VALLAREN Painel":
                    programa.AdicionarServico(new UtilitarioJRPainelServico());
                    break;
            }
        }

        /// <summary>
        /// Passes straight through to the GSNAPI service for the named application.
        /// </summary>
        public IEnumerable<LogAplicativo> ObterListaDeLogs(string nome)
        {
            return _GSNAPIServico.ObterLogDeAtualizacao(nome);
        }
    }
}
