/*
 * Checks EnviarController.getBetween on a reply text. It returns the text between a start marker
 * and an end marker, and an empty string when the start marker is absent.
 */
using NFSE.Controllers;
using Xunit;

namespace NFSE.Tests
{
    public class EnviarControllerTestes
    {
        [Fact]
        public void getBetween_da_o_texto_entre_as_marcas_ou_vazio()
        {
            const string resposta = "<r><Protocolo xmlns=\"http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd\">000123</Protocolo></r>";

            Assert.Equal("000123", EnviarController.getBetween(resposta, "<Protocolo xmlns=\"http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd\">", "</Protocolo>"));
            Assert.Equal("", EnviarController.getBetween(resposta, "<InscricaoMunicipal>", "</InscricaoMunicipal>"));
        }
    }
}
