/*
 * One printer entry with its position, model and path. It converts to and from a line of the form
 * NomeImpressoraNaoFiscalN=Modelo,PathImpressoraNaoFiscalN=Caminho.
 */
using System;

namespace JRUtilitariosDeInstalacao.Subdominio.JRServicoDeImpressao.Dominio.Entidades
{
    public class ConfiguracaoImpressora
    {
        public int Numero { get; set; }
        public string Modelo { get; set; }
        public string Caminho { get; set; }

        public ConfiguracaoImpressora(int numero, string modelo, string caminho)
        {
            Numero = numero;
            Modelo = modelo;
            Caminho = caminho;
        }

        public ConfiguracaoImpressora(string linhadeConfiguracao)
        {
            var configuracoesSeparadas = linhadeConfiguracao.Split(',');
            // Reads only the single character just before the first '=' as the number, so
            // "NomeImpressoraNaoFiscal3=EPSONT20" gives 3. Only one-digit positions round-trip.
            Numero = int.Parse(configuracoesSeparadas[0].Substring(configuracoesSeparadas[0].IndexOf("=") - 1, 1));
            Modelo = configuracoesSeparadas[0].Substring(configuracoesSeparadas[0].IndexOf("=") + 1);
            // The path is the text after the first '=' in the second comma-separated field; any
            // text after a further comma is dropped.
            Caminho = configuracoesSeparadas[1].Substring(configuracoesSeparadas[1].IndexOf("=") + 1);
        }

        public string ObterStringDeConfiguracao()
        {
            return $"NomeImpressoraNaoFiscal{Numero}={Modelo},PathImpressoraNaoFiscal{Numero}={Caminho}";
        }
    }
}
