/*
 * Checks the XML signing code against the shared test certificate. Each test builds or loads a
 * small NFS-e request and signs one element chosen by tag name. It then verifies, through
 * Teste.Confere, the Signature placed as a direct child of the element the caller named as its
 * holder. AssDigRecepLote is run on its loaded-document entry, on its file-path entry and on its
 * refusals, which return null and leave a message in mensagemResultado. One more test adds an
 * expired certificate to the current user's MY store and expects BuscaNome to give back an object
 * with no handle.
 */
using System;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using NFSE.Controllers.Betha.AssinaturaDigital;
using NFSE.Controllers.Publica;
using Xunit;

namespace NFSE.Tests
{
    public class AssinaturaTestes
    {
        /// <summary>
        /// The id attribute on Prestador is lower case; the signed reference must still pick it up
        /// as URI="#prest1".
        /// </summary>
        const string Consulta = "<ConsultarNfseRpsEnvio><IdentificacaoRps><Numero>7</Numero><Serie>A</Serie><Tipo>1</Tipo></IdentificacaoRps><Prestador id=\"prest1\"><Cnpj>11222333000181</Cnpj><InscricaoMunicipal>123</InscricaoMunicipal></Prestador></ConsultarNfseRpsEnvio>";
        /// <summary>
        /// Uses Id with a capital I, while the other two constants use id, so the reference is
        /// checked on both spellings.
        /// </summary>
        const string Rps = "<Rps><InfRps Id=\"rps1\"><IdentificacaoRps><Numero>15</Numero><Serie>A</Serie><Tipo>1</Tipo></IdentificacaoRps></InfRps></Rps>";
        /// <summary>
        /// The signed element InfPedidoCancelamento sits inside Pedido, so the signature is
        /// expected under Pedido, not under the root.
        /// </summary>
        const string Cancelamento = "<CancelarNfseEnvio><Pedido><InfPedidoCancelamento id=\"canc1\"><IdentificacaoNfse><Numero>3</Numero><Cnpj>11222333000181</Cnpj><InscricaoMunicipal>123</InscricaoMunicipal><CodigoMunicipio>4208203</CodigoMunicipio></IdentificacaoNfse><CodigoCancelamento>1</CodigoCancelamento></InfPedidoCancelamento></Pedido></CancelarNfseEnvio>";

        [Fact]
        public void SignXml_assina_o_Prestador_e_poe_a_assinatura_na_raiz()
        {
            var doc = new XmlDocument();
            doc.LoadXml(Consulta);

            // Signs Prestador; Confere then looks for the Signature among the root's direct
            // children.
            XmlDocument assinado = AssinaturaDigital.SignXml(doc, Teste.Certificado, "Prestador");

            Assert.True(Teste.Confere(assinado, assinado.DocumentElement));
            Assert.Contains("URI=\"#prest1\"", assinado.OuterXml);
            // The reference covers the provider: changing it breaks the signature.
            assinado.GetElementsByTagName("Cnpj")[0].InnerText = "99999999000191";
            Assert.False(Teste.Confere(assinado, assinado.DocumentElement));
        }

        [Fact]
        public void BuscaNome_da_Publica_nao_entrega_certificado_vencido()
        {
            // dados/vencido.cer was valid through 2020 only.
            var vencido = new X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dados", "vencido.cer"));
            // The expired certificate is added to MY and left there, so BuscaNome can find it by
            // subject and still has to turn it away.
            var store = new X509Store("MY", StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadWrite);
            store.Add(vencido);
            store.Close();

            // The call returns an object, not null, since Handle is read from it; a zero Handle
            // means it holds no certificate.
            Assert.Equal(IntPtr.Zero, new AssinaturaDigital().BuscaNome(vencido.Subject).Handle);
        }

        [Fact]
        public void XMLAssinatura_da_Publica_assina_o_arquivo_no_local_pedido()
        {
            string caminho = Teste.Arquivo(Cancelamento);

            // Takes the file path rather than a document; the signature goes under Pedido, while
            // the reference points at InfPedidoCancelamento's id.
            XmlDocument assinado = new AssinaturaDigital().XMLAssinatura(caminho, "InfPedidoCancelamento", Teste.Certificado, "Pedido", "");

            Assert.True(Teste.Confere(assinado, (XmlElement)assinado.GetElementsByTagName("Pedido")[0]));
            Assert.Contains("URI=\"#canc1\"", assinado.OuterXml);

            // AplicaAssinatura writes the signature under "ds"; it verifies in that form.
            XmlDocument comDs = new AssinaturaDigital().AplicaAssinatura(Teste.Arquivo(Cancelamento), "InfPedidoCancelamento", Teste.Certificado, "Pedido");
            Assert.Contains("<ds:SignedInfo>", comDs.OuterXml);
            Assert.True(Teste.Confere(comDs, (XmlElement)comDs.GetElementsByTagName("Pedido")[0]));
        }

        [Fact]
        public void Betha_assina_o_RPS_carregado_e_o_pedido_de_cancelamento()
        {
            // One instance serves both calls; mensagemResultado holds what its last call reported.
            var ass = new AssDigRecepLote();

            // RecepcionarLoteController: the RPS loaded from the file, the certificate taken from the store.
            var rps = new XmlDocument();
            rps.Load(Teste.Arquivo(Rps));
            // The signature is placed in Rps, the root, and the reference is made to InfRps's Id.
            XmlDocument rpsAssinado = ass.AplicaAssinatura(rps, "", "InfRps", Teste.Certificado, "Rps");
            // On failure the method returns null, and the reason in mensagemResultado becomes the
            // assertion message.
            Assert.True(rpsAssinado != null, ass.mensagemResultado);
            Assert.True(Teste.Confere(rpsAssinado, rpsAssinado.DocumentElement));
            Assert.Contains("URI=\"#rps1\"", rpsAssinado.OuterXml);

            // CancelarController: the file by its path, the signature inside Pedido.
            XmlDocument pedido = ass.XMLAssinatura(Teste.Arquivo(Cancelamento), "InfPedidoCancelamento", Teste.Certificado, "Pedido");
            Assert.True(Teste.Confere(pedido, (XmlElement)pedido.GetElementsByTagName("Pedido")[0]));
        }

        [Fact]
        public void Betha_recusa_a_tag_ausente_ou_repetida()
        {
            var ass = new AssDigRecepLote();
            var doc = new XmlDocument();

            // With no InfRps at all, signing returns null along with the missing-tag message.
            doc.LoadXml("<Rps><Outro Id=\"x\"/></Rps>");
            Assert.Null(ass.AplicaAssinatura(doc, "", "InfRps", Teste.Certificado, "Rps"));
            Assert.Equal("A tag de assinatura InfRps inexiste", ass.mensagemResultado);

            // The same document is reloaded with two InfRps elements; this ambiguity is refused
            // with a different message.
            doc.LoadXml("<Rps><InfRps Id=\"a\"/><InfRps Id=\"b\"/></Rps>");
            Assert.Null(ass.AplicaAssinatura(doc, "", "InfRps", Teste.Certificado, "Rps"));
            Assert.Equal("A tag de assinatura InfRps não é unica", ass.mensagemResultado);
        }
    }
}
