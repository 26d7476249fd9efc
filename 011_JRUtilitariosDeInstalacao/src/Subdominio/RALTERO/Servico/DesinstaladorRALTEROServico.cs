/*
 * Uninstalls the RALTERO program. It runs only when the program's folder exists, ends its
 * processes, deletes the folder and asks UtilCMD.RemoverPrograma to remove "Crystal Reports".
 */
using Compartilhado.Servicos;
using Compartilhado.Util;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Dominio.Constantes;
using JRUtilitariosDeInstalacao.Subdominio.RALTERO.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.RALTERO.Servico
{
    public class DesinstaladorRALTEROServico : BaseUtilitarioRALTERO
    {
        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // Processes are ended before ExcluirRALTERO, so the folder is not deleted while the
            // program is still running.
            return new List<EtapaUtilitario>()
            {
                new EtapaUtilitario("Iniciando", 0, new Task(()=> InicioPadrao())),
                new EtapaUtilitario("Parando serviços VALLAREN Gerente", 10, new Task(()=> EncerrarProcessosDoRALTERO())),
                new EtapaUtilitario("Excluindo VALLAREN Gerente", 50, new Task(()=> ExcluirRALTERO())),
                new EtapaUtilitario("Desinstalando Crystal", 75, new Task(()=> DesinstalarCrystal())),
                new EtapaUtilitario("Finalizando", 100, new Task(()=> FimPadrao())),

            };
        }

        public override bool EhParaExecutarEtapas()
        {
            return UtilTratarArquivos.ObterSeArquivoOUPastaExiste(ConstantesUtilitarioRALTERO.CaminhoDaPasta);
        }

        private void ExcluirRALTERO()
        {
            // Blocks on the asynchronous delete, so the Crystal step starts only after the folder
            // is gone.
            UtilTratarArquivos.ExcluirPasta(ConstantesUtilitarioRALTERO.CaminhoDaPasta).Wait();
        }

        private void DesinstalarCrystal()
        {
            UtilCMD.RemoverPrograma("Crystal Reports");
        }
    }
}
