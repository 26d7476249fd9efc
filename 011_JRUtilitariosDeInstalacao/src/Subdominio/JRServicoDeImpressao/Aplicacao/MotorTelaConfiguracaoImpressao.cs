/*
 * Keeps the printer list as text lines, one per printer, and supplies the model names for the
 * screen. Saving turns each entry into its configuration string and writes the lines to
 * ImpressorasRede.txt in the temporary download folder. Loading reads the same file name from the
 * installed service folder first, then from the temporary folder, and returns an empty list when
 * neither exists. Because of this, a list saved during setup is read back the next time the screen
 * opens.
 */
using System.Collections.Generic;
using System.Linq;
using Compartilhado.Servicos;
using JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Subdominio.JRServicosDeImpressoras.Dominio.Constantes;

namespace JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Aplicacao
{
    public class MotorTelaConfiguracaoImpressao
    {
        public void SalvarConfiguracoes(List<ConfiguracaoImpressora> configuracao)
        {
            var configsStrings = configuracao.Select(i => i.ObterStringDeConfiguracao()).ToList();

            UtilTratarArquivos.CriarArquivoDeTexto(@"C:\RALTERO\TempDownloadJR\", "ImpressorasRede.txt", configsStrings);
        }

        public List<ConfiguracaoImpressora> ObterConfiguracaoTemporaria()
        {
            string caminhoConfiguracao = @"C:\RALTERO\JRServicoImpressao\Impressoras\ImpressorasRede.txt";
            string caminhoConfiguracaoTmp = @"C:\RALTERO\TempDownloadJR\ImpressorasRede.txt";
            var impressoras = new List<ConfiguracaoImpressora>();
            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(caminhoConfiguracao))
                impressoras = UtilTratarArquivos.ObterLinhasDeUmArquivoDeTexto(caminhoConfiguracao).Select(i => new ConfiguracaoImpressora(i)).ToList();
            else if(UtilTratarArquivos.ObterSeArquivoOUPastaExiste(caminhoConfiguracaoTmp))
                impressoras = UtilTratarArquivos.ObterLinhasDeUmArquivoDeTexto(caminhoConfiguracaoTmp).Select(i => new ConfiguracaoImpressora(i)).ToList();

            return impressoras;
        }

        public List<string> ObterModelos()
        {
            // ToList builds a new list, so callers can add to or change it without altering the
            // constant list.
            return ConstantesUtilitarioJRServicoDeImpressao.ListaDeModelos.ToList();
        }
    }
}
