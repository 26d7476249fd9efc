/*
 * Removes PDV NFCE with the same steps as the ECF uninstaller, first the staging folder and then
 * C:\JRSystem\, with no precondition; only the product name differs, and the NFCE base constructor
 * sets it.
 */
using JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Entidades;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JRUtilitariosDeInstalacao.Subdominio.JRPDVNFCE.Servico
{
    public class DesinstaladorJRPDVNFCEServico : BaseUtilitarioJRPDVNFCE
    {
        public override bool EhParaExecutarEtapas()
        {
            return true;
        }

        public override List<EtapaUtilitario> ObterListaDeEtapas()
        {
            // The staging cleanup runs first; no step here touches the MySQL database or the ODBC
            // data sources.
            return new List<EtapaUtilitario>()
            {
                new EtapaUtilitario(texto: "Iniciando instalação",
                percentualConcluido: 00,
                task: new Task(InicioPadrao),
                ehParaExibirMensagem: false),


                new EtapaUtilitario(texto: "Excluindo arquivos temporários",
                 percentualConcluido: 25,
                task: new Task(ExcluirArquivosTemporarios), ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Excluindo arquivos temporários",
                 percentualConcluido: 50,
                task: new Task(ExcluirPastaJRSistem), ehParaExibirMensagem: false),

                new EtapaUtilitario(texto: "Finalizando",
                100,
                new Task(FimPadrao),false)
            };
        }
    }
}
