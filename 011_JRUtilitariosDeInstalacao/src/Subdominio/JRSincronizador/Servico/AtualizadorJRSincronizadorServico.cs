/*
 * Update sequence for the sincronizador, run only when the install folder already exists. The
 * service is stopped before its files are replaced. The configuration is then backed up, the new
 * package is extracted and moved in, and the backup is restored. Finally permissions are set
 * again, the service is restarted and the temporary files are removed.
 */
using JRUtilitariosDeInstalacao.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;
using static Compartilhado.Servicos.UtilTratarArquivos;

namespace JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Servico
{
    public class AtualizadorJRSincronizadorServico : BaseUtilitarioJRSincronizador
    {
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            #region Etapas da Instalação

            // The download step is the only one flagged true, and it also starts at 0. The fixed
            // progress values then continue from 65 to 100.
            var Etapas = new List<EtapaUtilitario>
            {
                new EtapaUtilitario($"Iniciando atualização do {ConstantesJRSincronizadorUtilitario.Nome}", 0    ,new Task(InicioPadrao                 ), false),
                new EtapaUtilitario($"Download atualização do {ConstantesJRSincronizadorUtilitario.Nome}", 0     , new Task(BaixarArquivosTemporarios  ), true),
                new EtapaUtilitario($"Parando serviço {ConstantesJRSincronizadorUtilitario.Nome}", 65     , new Task(PararServico               ), false),
                new EtapaUtilitario($"Mover arquivos inicial",70                            ,new Task(MoverArquivosInicial                   ), false),
                new EtapaUtilitario($"Extrair download", 75                         ,new Task(ExtrairArquivos                    ), false),
                new EtapaUtilitario($"Mover arquivos final",80                              ,new Task(MoverArquivosFinal                    ), false),
                new EtapaUtilitario($"Criar permissão na pasta {ConstantesJRSincronizadorUtilitario.Nome}",85     , new Task(CriarPermissaoNaNovaPasta  ), false),
                new EtapaUtilitario($"Iniciar do {ConstantesJRSincronizadorUtilitario.Nome}",90     , new Task(IniciarServico             ), false),
                new EtapaUtilitario($"Excluindo arquivos temporários"  , 95                 , new Task(ExcluirArquivosTemporarios ), false),
                new EtapaUtilitario($"Finalizando  atualização {ConstantesJRSincronizadorUtilitario.Nome}",	100  , new Task(base.FimPadrao                    ), false)
            };

            #endregion

            return Etapas;
        }

        /// <summary>
        /// Returns false when the install folder is absent, so a machine without an installation
        /// gets no update.
        /// </summary>
        public override bool EhParaExecutarEtapas()
        {
            return ObterSeArquivoOUPastaExiste(ConstantesJRSincronizadorUtilitario.CaminhoJRSincronizador);
        }

    }
}
