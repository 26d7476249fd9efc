/*
 * Defines the update sequence for the RALTERO program; it always runs, with no check for an
 * existing install. Processes are ended before old files are deleted and the new package is
 * extracted and moved in. Then DLLs are registered, Reload.bat runs, leftovers are deleted and the
 * program is started again.
 */
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.RALTERO.Servico
{
    public class AtualizadorRALTEROServico : BaseUtilitarioRALTERO
    {
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // Steps run in list order, and each lambda is wrapped in an unstarted Task.
            // ExcluirArquivosAntigos appears twice: before extraction and again after Reload.bat.
            return new List<EtapaUtilitario>()
            {
                new EtapaUtilitario("Iniciando atualização VALLAREN Gerente",0,new Task(()=>InicioPadrao())),
                new EtapaUtilitario("Baixando atualização VALLAREN Gerente", 0,new Task(()=>BaixarArquivosTemporarios()),true),
                new EtapaUtilitario("Encerrando processos", 50,new Task(()=> EncerrarProcessosDoRALTERO())),
                new EtapaUtilitario("Excluindo arquivos antigos", 60,new Task(()=>ExcluirArquivosAntigos())),
                new EtapaUtilitario("Extraindo arquivos", 70,new Task(()=>ExtrairArquivoATJR())),
                new EtapaUtilitario("Movendo arquivos", 75,new Task(()=>MoverArquivosRALTERO())),
                new EtapaUtilitario("Registrando DLLs", 80,new Task(()=>ResitrarDLLsAtualizacao())),
                new EtapaUtilitario("Executando Reload.bat", 80,new Task(()=>ExecutarReload())),
                new EtapaUtilitario("Removendo arquivos temporários", 95,new Task(()=>ExcluirArquivosAntigos())),
                new EtapaUtilitario("Executando VALLAREN Gerente", 99,new Task(()=>ExecutarRALTERO())),
                new EtapaUtilitario("Finalizando atualização VALLAREN Gerente", 100,new Task(()=> FimPadrao()))
            };
        }

        public override bool EhParaExecutarEtapas()
        {
            return true;
        }
    }
}
