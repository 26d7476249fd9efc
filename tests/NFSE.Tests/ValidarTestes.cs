/*
 * Checks Validar.ValidarXml against dados/consulta.xsd. The two files differ only in Cnpj: one
 * with fourteen digits must pass, and one with six must fail.
 */
using System;
using System.IO;
using NFSE.Utils;
using Xunit;

namespace NFSE.Tests
{
    public class ValidarTestes
    {
        static readonly string Esquema = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dados", "consulta.xsd");

        [Fact]
        public void ValidarXml_aceita_o_arquivo_do_esquema_e_recusa_o_que_foge_dele()
        {
            var validar = new Validar();

            Assert.True(validar.ValidarXml(Teste.Arquivo("<ConsultarNfseRpsEnvio><Numero>7</Numero><Cnpj>11222333000181</Cnpj></ConsultarNfseRpsEnvio>"), Esquema));
            Assert.False(validar.ValidarXml(Teste.Arquivo("<ConsultarNfseRpsEnvio><Numero>7</Numero><Cnpj>112223</Cnpj></ConsultarNfseRpsEnvio>"), Esquema));
        }
    }
}
