using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using JRUtilitariosDeInstalacao.Dominio.Interfaces;
using JRUtilitariosDeInstalacao.Subdominio.JRPainel.Dominio;
using System;
using System.Reflection;
using static Compartilhado.Servicos.UtilTratarArquivos;

namespace JRUtilitariosDeInstalacao.Subdominio.JRPainel.Servico
{
    class UtilitarioJRPainelServico : UtilitarioBaseServico
    {
        public override IUtilitario ObterServicoAtualizacao()
        {
            return new AtualizadorJRPainelServico(ConstantesUtilitarioJRPainel.Nome);
        }

        /// <summary>
        /// Installing the panel is the same download, extract and move as updating it.
        /// </summary>
        public override IUtilitario ObterServicoInstalacao()
        {
            return ObterServicoAtualizacao();
        }

        /// <summary>
        /// The panel runs from the folder it would remove, so it is not removed by itself.
        /// </summary>
        public override IUtilitario ObterServicoDesinstalacao()
        {
            throw new UtilTratarErros.Dominio.Entidades.RetornoErro($"O {ConstantesUtilitarioJRPainel.Nome} não pode ser desinstalado por ele mesmo.", 0, false);
        }

        public override string ObterVersaoInstalada()
        {
            if(ObterSeArquivoOUPastaExiste(ConstantesUtilitarioJRPainel.CaminhoDoExecutavelDoJRPainel))
            {
                return $"{AssemblyName.GetAssemblyName(ConstantesUtilitarioJRPainel.CaminhoDoExecutavelDoJRPainel).Version}";
            }
            return "0.0.0.1";
        }
    }
}
