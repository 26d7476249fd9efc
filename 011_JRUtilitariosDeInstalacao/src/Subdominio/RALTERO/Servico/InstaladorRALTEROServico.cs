/*
 * Installs the RALTERO program after two dialogs: an options screen that supplies the installation
 * configuration, and an ODBC connection screen. Cancelling either one throws OperacaoCancelada,
 * which the catch passes to TratarErro, so no helper utilities are queued and no steps run. On
 * success, the chosen helper installers are queued and each is checked, then this utility's own
 * steps are run. The step list reads the stored configuration, so it depends on ExecutarEtapas
 * having set it first.
 */
using Compartilhado.Util;
using Criptografia.Apresentacao;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Configuracao.Apresentacao;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Configuracao.Dominio;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.ProgramasAuxiliares.Anydesk;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.ProgramasAuxiliares.Crystal;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.ProgramasAuxiliares.Doro;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.ProgramasAuxiliares.HeidiSql;
using JRUtilitariosDeInstalacao.Subdominio.MySQL;
using JRUtilitariosDeInstalacao.Subdominio.ODBC;
using System;
using System.Collections.Generic;
using System.Windows;
using UtilTratarErros.Dominio.Constantes;

namespace JRUtilitariosDeInstalacao.Subdominio.RALTERO.Servico
{
    public class InstaladorRALTEROServico : BaseUtilitarioRALTERO
    {

        /// <summary>
        /// Null until the options dialog completes. ObterListaDeEtapas reads EhEstacao from it and
        /// would throw if called before then.
        /// </summary>
        ConfiguracaoInstalacaoRALTERO _configuracaoInstalacao;

        public override void ExecutarEtapas()
        {
            ConexaoDeInstalacao _conexaoDeInstalacao = new ConexaoDeInstalacao("RALTERO", ConstantesUtilitarioRALTERO.CaminhoArquivoODBCGSN,true);

            TelaOpcoesInstalcaoRALTERO telaInstalacao = new TelaOpcoesInstalcaoRALTERO();

            try
            {
                telaInstalacao.ShowDialog();
                if (!telaInstalacao.Avancar)
                    throw TabelaDeErros.OperacaoCancelada;

                _configuracaoInstalacao = telaInstalacao.ConfiguracaoInstalacao;

                _conexaoDeInstalacao.ShowDialog();

                if (!_conexaoDeInstalacao.Avancar)
                    throw TabelaDeErros.OperacaoCancelada;

                // Helper utilities are queued before VerificarEtapas, and each one is passed to
                // VerificarInstalacao. The as cast gives null for any entry that is not an
                // IUtilitario.
                AdicionarListaUtilitarios(_configuracaoInstalacao);
                utilitarios.ForEach(i => VerificarInstalacao(i as IUtilitario));

                VerificarEtapas();
            }
            catch (Exception ex)
            {
                // Every failure, cancellation included, is passed to TratarErro here rather than
                // rethrown.
                CompartilhadoUtilTratarErros.TratarErro(ex);
            }
        }

        /// <summary>
        /// Appends to utilitarios without clearing it, so calling this twice queues duplicates.
        /// ODBC and Crystal are always added. MySQL comes first when chosen, and HeidiSQL, Doro and
        /// Anydesk follow in that order only if selected. Example: with InstalarMysql and
        /// InstalarDoro true, the queue is MySQL, ODBC, Crystal, Doro.
        /// </summary>
        private void AdicionarListaUtilitarios(ConfiguracaoInstalacaoRALTERO configuracao)
        {
            if (configuracao.InstalarMysql)
                utilitarios.Add(new InstaladorMySQLServico());

            utilitarios.Add(new InstaladorODBCServico());
            utilitarios.Add(new UtilitarioCrystalServico());

            if (configuracao.InstalarHeidiSql)
                utilitarios.Add(new UtilitarioHeidiSqlServico());

            if (configuracao.InstalarDoro)
                utilitarios.Add(new UtilitarioDoroServico());

            if (configuracao.InstalarAnydesk)
                utilitarios.Add(new UtilitarioAnydeskServico());
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // For a station (EhEstacao true), the database step becomes a null entry rather than
            // being left out, so the list keeps its length and callers see a null element.
            // ExcluirArquivosAntigos runs at both 60 and 90.
            return new List<EtapaUtilitario>()
            {
                new EtapaUtilitario("Iniciando atualização VALLAREN Gerente",0,new System.Threading.Tasks.Task(()=>InicioPadrao())),
                new EtapaUtilitario("Baixando dlls VALLAREN Gerente",0,new System.Threading.Tasks.Task(()=>BaixarDLLs()),true),
                new EtapaUtilitario("Extraindo dlls VALLAREN Gerente",25,new System.Threading.Tasks.Task(()=>ExtrairDlls())),
                new EtapaUtilitario("Registrando Dlls VALLAREN Gerente",30,new System.Threading.Tasks.Task(()=>RegistrarDlls())),
                new EtapaUtilitario("Criando conexão ODBC",35,new System.Threading.Tasks.Task(()=>CriarODBCGSN())),
                new EtapaUtilitario("Extraindo arquivos",37,new System.Threading.Tasks.Task(()=>ExtrairArquivoATJR())),
                new EtapaUtilitario("Encerrando processos",40,new System.Threading.Tasks.Task(()=>EncerrarProcessosDoRALTERO())),
                new EtapaUtilitario("Movendo arquivos",44,new System.Threading.Tasks.Task(()=>MoverArquivosRALTERO())),
                _configuracaoInstalacao.EhEstacao ? null : new EtapaUtilitario("Criando banco RALTERO",51,new System.Threading.Tasks.Task(()=>CriarBancoRALTERO())),
                new EtapaUtilitario("Criando pasta NFE",58,new System.Threading.Tasks.Task(()=>CriarPastasNFE())),
                new EtapaUtilitario("Removendo arquivos temporários",60,new System.Threading.Tasks.Task(()=>ExcluirArquivosAntigos())),
                new EtapaUtilitario("Removendo arquivos temporários",70,new System.Threading.Tasks.Task(()=>CriarAtalhoRALTERO())),
                new EtapaUtilitario("Criando permissão na pasta RALTERO",80,new System.Threading.Tasks.Task(()=>AdicionarPermissao())),
                new EtapaUtilitario("Executando Reload.bat",85,new System.Threading.Tasks.Task(()=>ExecutarReload())),
                new EtapaUtilitario("Exluindo arquivos antigos",90,new System.Threading.Tasks.Task(()=>ExcluirArquivosAntigos())),
                new EtapaUtilitario("Executando VALLAREN Gerente",95,new System.Threading.Tasks.Task(()=>ExecutarRALTERO())),
                new EtapaUtilitario("Finalizando atualização VALLAREN Gerente",100,new System.Threading.Tasks.Task(()=> base.FimPadrao())),
            };
        }

        /// <summary>
        /// Always true; whether anything is installed is decided by the dialogs in ExecutarEtapas.
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            return true;
        }
    }
}
