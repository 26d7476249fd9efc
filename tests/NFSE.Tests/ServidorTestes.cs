/*
 * Drives the NFS-e operations end to end against the web service reached through NFSE_URL. Some
 * tests post raw SOAP envelopes built here; others run App.Executar as the executable would. Each
 * test draws a provider CNPJ with a random tail, so one run's lots are unlikely to meet another's.
 * Results are read from files named like the input path, with arqxml replaced by retorno or erro.
 * Executar runs a job on a worker task and fails after 30 seconds; Enviar posts one envelope
 * through the request that ServerController builds.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Controls;
using System.Xml;
using NFSE.Controllers;
using NFSE.Servicos;
using Xunit;

namespace NFSE.Tests
{
    /// <summary>Tests that call the stand-in, at the address NFSE_URL gives (scripts/enderecos.sh).</summary>
    [Collection("NFSE_URL")]
    public class ServidorTestes
    {

        [Fact]
        public void ConsultarRps_da_a_situacao_do_lote_recebido()
        {
            // Ten fixed digits plus Next(1000, 9999), which yields 1000 to 9998, give a 14-digit
            // CNPJ.
            string cnpj = "1122233300" + new Random().Next(1000, 9999);
            string lote = "<EnviarLoteRpsEnvio><LoteRps xmlns=\"http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd\"><NumeroLote>41</NumeroLote><Cnpj>" + cnpj + "</Cnpj><InscricaoMunicipal>55</InscricaoMunicipal><QuantidadeRps>1</QuantidadeRps><ListaRps><Rps><InfRps><IdentificacaoRps><Numero>1</Numero><Serie>A</Serie><Tipo>1</Tipo></IdentificacaoRps></InfRps></Rps></ListaRps></LoteRps></EnviarLoteRpsEnvio>";
            // The lot and the credentials, P1 holding the CNPJ and P2 the password, travel
            // together in one RecepcionarLoteRps body.
            string resposta = Enviar(EnviarController.SoapAction, 0, "<RecepcionarLoteRps xmlns=\"http://www.sistema.com.br/Sistema.Ws.Nfse\">" + lote + "<pParam><P1 xmlns=\"http://www.sistema.com.br/Sistema.Ws.Nfse.Cn\">" + cnpj + "</P1><P2 xmlns=\"http://www.sistema.com.br/Sistema.Ws.Nfse.Cn\">senha</P2></pParam></RecepcionarLoteRps>");
            // The start marker must match the reply's namespace declaration exactly; any other
            // spelling makes getBetween return empty, and the next assert fails.
            string protocolo = EnviarController.getBetween(resposta, "<Protocolo xmlns=\"http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd\">", "</Protocolo>");
            Assert.NotEqual("", protocolo);

            var envio = new ConsultarSituacaoLoteRpsEnvio { Prestador = new tcIdentificacaoPrestador { Cnpj = cnpj, InscricaoMunicipal = "55" }, Protocolo = protocolo };
            // Asks about the same protocol through ConsultarRps, with the same CNPJ and password.
            ConsultarSituacaoLoteRpsResposta situacao = new ConsultarRps().ConsultarLoteRps(envio, new ddDuasStrings { P1 = cnpj, P2 = "senha" });

            // The lot number comes back as text, "41", the one sent in the lot.
            Assert.Equal(4, situacao.Situacao);
            Assert.Equal("41", situacao.NumeroLote);
        }

        [Fact]
        public void Enviar_segue_do_lote_a_situacao_e_ao_lote_e_grava_o_retorno()
        {
            string cnpj = "1122233300" + new Random().Next(1000, 9999);
            string caminho = Teste.Arquivo("<EnviarLoteRpsEnvio><LoteRps xmlns=\"http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd\"><NumeroLote>42</NumeroLote><Cnpj>" + cnpj + "</Cnpj><InscricaoMunicipal>55</InscricaoMunicipal><QuantidadeRps>1</QuantidadeRps><ListaRps><Rps><InfRps><IdentificacaoRps><Numero>2</Numero><Serie>A</Serie><Tipo>1</Tipo></IdentificacaoRps></InfRps></Rps></ListaRps></LoteRps></EnviarLoteRpsEnvio>");

            // Arguments are the operation name, CNPJ, password and input path.
            Executar("Enviar", cnpj, "senha", caminho);
            // The next lot in the same file, under a password with & and <: its reply is written over the earlier one.
            File.WriteAllText(caminho, File.ReadAllText(caminho).Replace("<NumeroLote>42<", "<NumeroLote>43<").Replace("<Numero>2<", "<Numero>3<"));
            // Empties the reply file so that the check below sees only what the second run writes.
            File.WriteAllText(caminho.Replace("arqxml", "retorno"), "");
            // A raw & or < is not valid in XML text, so this run succeeds only if the password
            // reaches the envelope escaped.
            Executar("Enviar", cnpj, "s&nha<1", caminho);

            Assert.Contains("<CodigoVerificacao>", File.ReadAllText(caminho.Replace("arqxml", "retorno")));

            // A protocol the service does not know: its error reply is saved.
            Executar("ConsultarSit", cnpj, "senha", caminho, "000000000000", "55");
            // The error reply is written to the file named with erro in place of arqxml.
            Assert.Contains("<Codigo>E4</Codigo>", File.ReadAllText(caminho.Replace("arqxml", "erro")));
        }

        [Fact]
        public void Betha_RecepcionarLote_segue_do_lote_a_situacao_e_ao_lote_e_grava_o_retorno()
        {
            string cnpj = "1122233300" + new Random().Next(1000, 9999);
            string caminho = Teste.Arquivo("<Rps><InfRps Id=\"rps3\"><IdentificacaoRps><Numero>3</Numero><Serie>B</Serie><Tipo>1</Tipo></IdentificacaoRps></InfRps></Rps>");

            // Betha takes a different argument order: path, the certificate subject used to look
            // it up in the store, CNPJ, municipal registration, then 43 here and 44 on the second
            // run.
            Executar("Betha.RecepcionarLote", caminho, Teste.Certificado.Subject, cnpj, "55", "43");
            // Changes the RPS number from 3 to 4; the next line empties the reply file, so only
            // the second run's reply is checked.
            File.WriteAllText(caminho, File.ReadAllText(caminho).Replace("<Numero>3<", "<Numero>4<"));
            File.WriteAllText(caminho.Replace("arqxml", "retorno"), "");
            Executar("Betha.RecepcionarLote", caminho, Teste.Certificado.Subject, cnpj, "55", "44");

            Assert.Contains("<CodigoVerificacao>", File.ReadAllText(caminho.Replace("arqxml", "retorno")));
        }

        [Fact]
        public void Betha_Cancelar_sem_arqxml_no_caminho_guarda_o_pedido()
        {
            // The reply's name is the input's with "arqxml" replaced; a name without it must not cost the input.
            string caminho = Path.Combine(Path.GetDirectoryName(Teste.Arquivo("")), "pedido.xml");
            const string pedido = "<CancelarNfseEnvio><Pedido><InfPedidoCancelamento id=\"c9\"><IdentificacaoNfse><Numero>999999</Numero><Cnpj>11222333000181</Cnpj><InscricaoMunicipal>55</InscricaoMunicipal><CodigoMunicipio>4208203</CodigoMunicipio></IdentificacaoNfse><CodigoCancelamento>1</CodigoCancelamento></InfPedidoCancelamento></Pedido></CancelarNfseEnvio>";
            File.WriteAllText(caminho, pedido);

            // Record.Exception swallows any failure of the run, the 30-second timeout included,
            // because only the input file's survival is checked.
            Record.Exception(() => Executar("Betha.Cancelar", caminho, Teste.Certificado.Subject));

            Assert.True(File.Exists(caminho));
        }

        [Fact]
        public void SimpliisGerarNfs_assina_com_o_prefixo_xd_e_grava_a_NFSe()
        {
            string cnpj = "1122233300" + new Random().Next(1000, 9999);
            // A full SOAP envelope with prefixed names; the signed element is
            // InfDeclaracaoPrestacaoServico, with Id d4, inside the outer nfse:Rps.
            string caminho = Teste.Arquivo("<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:sis=\"http://www.sistema.com.br/Sistema.Ws.Nfse\" xmlns:nfse=\"http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd\"><soapenv:Body><sis:GerarNfse><nfse:Rps><nfse:InfDeclaracaoPrestacaoServico Id=\"d4\"><nfse:Rps><nfse:IdentificacaoRps><nfse:Numero>4</nfse:Numero><nfse:Serie>S</nfse:Serie><nfse:Tipo>1</nfse:Tipo></nfse:IdentificacaoRps></nfse:Rps><nfse:Prestador><nfse:Cnpj>" + cnpj + "</nfse:Cnpj></nfse:Prestador></nfse:InfDeclaracaoPrestacaoServico></nfse:Rps></sis:GerarNfse></soapenv:Body></soapenv:Envelope>");

            Executar("SimpliisGerarNfs", caminho, Teste.Certificado.Subject);

            // The controller leaves the signed request in the file: the signature, under xd, verifies.
            var enviado = new XmlDocument();
            enviado.Load(caminho);
            Assert.Contains("<xd:SignedInfo>", enviado.OuterXml);
            // GetElementsByTagName matches the qualified name in document order, so index 0 is the
            // outer nfse:Rps, not the one nested in InfDeclaracaoPrestacaoServico.
            Assert.True(Teste.Confere(enviado, (XmlElement)enviado.GetElementsByTagName("nfse:Rps")[0]));
            Assert.Contains("<CodigoVerificacao>", File.ReadAllText(caminho.Replace("arqxml", "retorno")));
        }

        /// <summary>Runs the operation as NFSE.exe starts it; a job that does not end in 30 s fails.</summary>
        static void Executar(params string[] argumentos)
        {
            // App.Executar gets a fresh Label as its status control. If Wait returns false after
            // 30 seconds the assert fails, but the task keeps running.
            Assert.True(Task.Run(() => App.Executar(argumentos, new Label())).Wait(TimeSpan.FromSeconds(30)), "sem resposta em 30 s");
        }

        static string Enviar(string acao, int servico, string corpo)
        {
            // The request comes from ServerController, so the address and SOAP action are the ones
            // the program itself uses.
            HttpWebRequest pedido = new ServerController().CreateWebRequest(acao, servico);
            // Wraps the body in a SOAP 1.1 envelope and encodes it as UTF-8.
            byte[] dados = Encoding.UTF8.GetBytes("<soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>" + corpo + "</soap:Body></soap:Envelope>");
            using (Stream s = pedido.GetRequestStream()) s.Write(dados, 0, dados.Length);
            // GetResponse throws on an HTTP error status, so a failed call surfaces as an
            // exception rather than as reply text.
            using (WebResponse r = pedido.GetResponse())
            using (var leitor = new StreamReader(r.GetResponseStream()))
                return leitor.ReadToEnd();
        }
    }
}
