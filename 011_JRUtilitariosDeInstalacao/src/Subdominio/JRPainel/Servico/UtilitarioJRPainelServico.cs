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
