using System;
using System.IO;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using NFSE.Controllers;
using NFSE.Controllers.Publica;
using NFSE.Servicos;
using NFSE.Utils;
using Xunit;

namespace NFSE.Tests
{
    /// <summary>Tests that read or change NFSE_URL; those that call the stand-in take its address from the env (scripts/enderecos.sh).</summary>
    [Collection("NFSE_URL")]
    public class ServidorTestes
    {

        [Fact]
        public void CreateWebRequest_leva_a_acao_ao_endereco_do_servico_e_NFSE_URL_troca_o_servidor()
        {
            string antes = Environment.GetEnvironmentVariable("NFSE_URL");
            try
            {
                Environment.SetEnvironmentVariable("NFSE_URL", "http://127.0.0.1:9830");
                HttpWebRequest pedido = new ServerController().CreateWebRequest(Controllers.Betha.CancelarController.SoapAction, 5);
                // CancelarController hands the certificate on as the TLS client certificate.
                pedido.ClientCertificates.Add((X509Certificate)Teste.Certificado);

                Assert.Equal("http://127.0.0.1:9830/e-nota-contribuinte-ws/cancelarNfse", pedido.RequestUri.ToString());
                Assert.Equal(Controllers.Betha.CancelarController.SoapAction, pedido.Headers["SOAPAction"]);
                Assert.Equal("POST", pedido.Method);
                Assert.Equal(Teste.Certificado.Thumbprint, new X509Certificate2(pedido.ClientCertificates[0]).Thumbprint);
                Assert.Equal("http://127.0.0.1:9830/nfse_integracao/Services", new ServerController().CreateWebRequest("", (int)EPrefeitura.Itajai).RequestUri.ToString());

                Environment.SetEnvironmentVariable("NFSE_URL", null);
                Assert.Equal("e-gov.betha.com.br", new ServerController().CreateWebRequest("", 2).RequestUri.Host);
            }
            finally
            {
                Environment.SetEnvironmentVariable("NFSE_URL", antes);
            }
        }

        [Fact]
        public void ConsultarRps_da_a_situacao_do_lote_recebido()
        {
            string cnpj = "1122233300" + new Random().Next(1000, 9999);
            string lote = "<EnviarLoteRpsEnvio><LoteRps xmlns=\"http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd\"><NumeroLote>41</NumeroLote><Cnpj>" + cnpj + "</Cnpj><InscricaoMunicipal>55</InscricaoMunicipal><QuantidadeRps>1</QuantidadeRps><ListaRps><Rps><InfRps><IdentificacaoRps><Numero>1</Numero><Serie>A</Serie><Tipo>1</Tipo></IdentificacaoRps></InfRps></Rps></ListaRps></LoteRps></EnviarLoteRpsEnvio>";
            string resposta = Enviar(EnviarController.SoapAction, 0, "<RecepcionarLoteRps xmlns=\"http://www.sistema.com.br/Sistema.Ws.Nfse\">" + lote + "<pParam><P1 xmlns=\"http://www.sistema.com.br/Sistema.Ws.Nfse.Cn\">" + cnpj + "</P1><P2 xmlns=\"http://www.sistema.com.br/Sistema.Ws.Nfse.Cn\">senha</P2></pParam></RecepcionarLoteRps>");
            string protocolo = EnviarController.getBetween(resposta, "<Protocolo xmlns=\"http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd\">", "</Protocolo>");
            Assert.NotEqual("", protocolo);

            var envio = new ConsultarSituacaoLoteRpsEnvio { Prestador = new tcIdentificacaoPrestador { Cnpj = cnpj, InscricaoMunicipal = "55" }, Protocolo = protocolo };
            ConsultarSituacaoLoteRpsResposta situacao = new ConsultarRps().ConsultarLoteRps(envio, new ddDuasStrings { P1 = cnpj, P2 = "senha" });

            Assert.Equal(4, situacao.Situacao);
            Assert.Equal("41", situacao.NumeroLote);
        }

        [Fact]
        public void Pedido_de_cancelamento_assinado_passa_no_esquema_da_prefeitura()
        {
            // PublicaCancelarController: sign inside Pedido, save, validate against the city's schema.
            string caminho = Teste.Arquivo("<CancelarNfseEnvio><Pedido><InfPedidoCancelamento id=\"c1\"><IdentificacaoNfse><Numero>3</Numero><Cnpj>11222333000181</Cnpj><CodigoMunicipio>4208203</CodigoMunicipio></IdentificacaoNfse><CodigoCancelamento>1</CodigoCancelamento></InfPedidoCancelamento></Pedido></CancelarNfseEnvio>");
            new AssinaturaDigital().XMLAssinatura(caminho, "InfPedidoCancelamento", Teste.Certificado, "Pedido", "").Save(caminho);

            Assert.True(new Validar().ValidarXml(caminho, @"http://fazenda.itajai.sc.gov.br/nfse/schema_nfse_v03.xsd"));
        }

        static string Enviar(string acao, int servico, string corpo)
        {
            HttpWebRequest pedido = new ServerController().CreateWebRequest(acao, servico);
            byte[] dados = Encoding.UTF8.GetBytes("<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" + corpo + "</soap:Body></soap:Envelope>");
            using (Stream s = pedido.GetRequestStream()) s.Write(dados, 0, dados.Length);
            using (WebResponse r = pedido.GetResponse())
            using (var leitor = new StreamReader(r.GetResponseStream()))
                return leitor.ReadToEnd();
        }
    }
}
