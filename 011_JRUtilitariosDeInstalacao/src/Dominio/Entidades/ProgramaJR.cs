/*
 * Describes one program: its repository data, the installed version reported by its service, and a
 * status from comparing the two versions. AdicionarServico must be called before
 * DefinirArgumentos, because it sets the Servico that both use. It also refreshes VersaoInstalada
 * and Status.
 */
using Compartilhado.Util;
using IntegracaoGSNAPI.Dominio.Entidades;
using JRUtilitariosDeInstalacao.Dominio.Abstratas;
using UtilTratarErros.Dominio.Entidades;

namespace JRUtilitariosDeInstalacao.Dominio.Entidades
{
    public class ProgramaJR
    {
        public ProgramaJR(Aplicativo aplicativo)
        {
            this.DadosDoAplicativo = aplicativo;
            this.Status = EnumStatusProgramaJR.Indefinido;
        }

        public Aplicativo DadosDoAplicativo { get; private set; }
        public string VersaoInstalada { get; private set; }
        /// <summary>
        /// True for Instalado, Atualizado and Desatualizado.
        /// </summary>
        public bool EstahInstalado { get => this.Status != EnumStatusProgramaJR.Desinstalado && this.Status != EnumStatusProgramaJR.Indefinido; }
        public EnumStatusProgramaJR Status { get; private set; }
        public UtilitarioBaseServico Servico { get; private set; }

        public void AdicionarServico(UtilitarioBaseServico servico)
        {
            this.Servico = servico;

            ObterDadosDaVersaoInstalada();
        }

        /// <summary>
        /// Never returns false: a missing program or service throws RetornoErro with code 1 or 2.
        /// </summary>
        public static bool EhValido(ProgramaJR programa)
        {
            if (programa == null)
                throw new RetornoErro("Programa não foi selecionado", 1, true);

            if (programa.Servico == null)
                throw new RetornoErro("Serviço não foi Inicializado", 2, true);

            return true;
        }

        private void ObterDadosDaVersaoInstalada()
        {
            this.VersaoInstalada = this.Servico.ObterVersaoInstalada();
            this.Status = this.ObterStatus();
        }

        private EnumStatusProgramaJR ObterStatus()
        {
            // Missing repository data or an empty installed version counts as Desinstalado.
            if (this.DadosDoAplicativo == null || string.IsNullOrEmpty(this.VersaoInstalada))
                return EnumStatusProgramaJR.Desinstalado;

            System.Version versaoInstalada = UtilTratarTexto.ConverterTextoParaVersao(this.VersaoInstalada);
            System.Version versaoRepositorio = UtilTratarTexto.ConverterTextoParaVersao(this.DadosDoAplicativo.UltimaVersao);


            // CompareTo yields -1, 0 or 1. Installed 1.2.0 against repository 1.3.0 gives -1, so
            // the status is Desatualizado. Equal versions give Instalado, and a newer installed
            // version gives Atualizado.
            switch (versaoInstalada.CompareTo(versaoRepositorio))
            {
                case -1:
                    return EnumStatusProgramaJR.Desatualizado;
                case 0:
                    return EnumStatusProgramaJR.Instalado;
                case 1:
                    return EnumStatusProgramaJR.Atualizado;
                default:
                    return EnumStatusProgramaJR.Indefinido;
            }
        }

        public void DefinirArgumentos(string[] argumentos)
        {
            // Stores the arguments on the service, so Servico must already be set.
            this.Servico.Argumentos = argumentos;
        }
    }
}
