/*
 * Installs PDV NFCE along the same path as the ECF installer: two ODBC dialogs, then the MySQL and
 * ODBC checks, then a step list. Its download adds the NFCE updater and the XSD package, the
 * updater runs after the files are moved, and the shortcuts follow the NFCE layout. The finishing
 * step is the inherited FimPadrao, so no technician tool is launched.
 */
using Compartilhado.Servicos;
using Compartilhado.Util;
using Criptografia.Apresentacao;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Dominio.Entidades;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Servico
{
    public class InstaladorJRPDVNFCEServico : BaseUtilitarioJRPDVNFCE
    {
        public override void ExecutarEtapas()
        {
            // These are the same file paths that AdicionarConexaoDoBancoODBC reads in a later
            // step.
            var ODBC_ECF = new ConexaoDeInstalacao("ECF", "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\ODBCECF.txt", true);
            var ODBC_RALTERO = new ConexaoDeInstalacao("RALTERO", "C:\\RALTERO\\TempDownloadJR\\JRPDVECF\\ODBCGSN.txt", true);

            try
            {
                ODBC_RALTERO.ShowDialog();
                // A cancelled dialog throws OperacaoCancelada into the catch below, which skips
                // the checks and every step.
                if (!ODBC_RALTERO.Avancar)
                    throw UtilTratarErros.Dominio.Constantes.TabelaDeErros.OperacaoCancelada;

                ODBC_ECF.ShowDialog();
                if (!ODBC_ECF.Avancar)
                    throw UtilTratarErros.Dominio.Constantes.TabelaDeErros.OperacaoCancelada;

                // The services are checked only after both dialogs have been confirmed.
                VerificarInstalacao(_servicoMysql);
                VerificarInstalacao(_servicoODBC);

                VerificarEtapas();
            }
            catch (Exception x)
            {
                // The handler absorbs the error, and ExecutarEtapas returns normally.
                CompartilhadoUtilTratarErros.TratarErro(x);
            }
        }

        public override bool EhParaExecutarEtapas()
        {
            return true;
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // AtualizarParaNFCE runs atnfce.exe from staging after the move and before the cleanup
            // at 95, because the cleanup deletes that executable; the overridden extraction also
            // puts the XSD files in C:\JRSystem\NFCe\.
            return new List<EtapaUtilitario>()
            {
                new EtapaUtilitario(texto: "Iniciando instalação",
                percentualConcluido: 00,
                task: new Task(InicioPadrao),
                ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Baixando arquivos",
                percentualConcluido: 50,
                task: new Task(BaixarArquivosTemporarios),
                ehParaExibirMensagem: true),

                new EtapaUtilitario(texto: "Extraindo arquivos",
                percentualConcluido: 60,
                task: new Task(ExtrairArquivosTemporarios),
                ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Criando banco de dados",
                percentualConcluido: 60,
                task: new Task(CriarBancoECF),
                ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Criando conexão ODBC",
                percentualConcluido: 70,
                task: new Task(AdicionarConexaoDoBancoODBC),
                ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Movendo arquivos",
                percentualConcluido: 80,
                task: new Task(MovendoArquivosParaPastaInstalacao),
                ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Atualizar para NFCE",
                percentualConcluido: 80,
                task: new Task(AtualizarParaNFCE),
                ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Criando Atalho",
                percentualConcluido: 90,
                task: new Task(AdicionarIconeNaAreaDetrabalhoNFCE),
                ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Excluindo arquivos temporários",
                 percentualConcluido: 95,
                task: new Task(ExcluirArquivosTemporarios), ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Finalizando",
                100,
                new Task(FimPadrao),false)
            };
        }

        /// <summary>
        /// Parameterless overload for the step list; true selects NFCEOriginal.SQL.
        /// </summary>
        protected void CriarBancoECF() => CriarBancoECF(true);
    }
}
