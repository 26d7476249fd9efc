/*
 * Runs the PAFECF_EnvioXML jobs through EnvioRZ_RequisitoLVIII, EnvioEstoque_RequisitoLIX,
 * ConsultaProtocolo and ConsultaPendencia against the ECF and RALTERO databases and the web
 * service. The shared BlocoXAmbiente writes the company, sales days and stock rows. A common path
 * runs as follows: Empresa resets the company; ReducaoZ adds a day; ReducaoZEnviada generates and
 * signs it into Reg02.Saida; TransmissaoInLoco sends it; the test writes the returned receipt into
 * Reg02.Protocolo before calling the class under test. Sending the same signed file twice yields a
 * refused receipt, which is how rejected reductions and pendencies are made. Random series and
 * product codes keep each test's rows apart.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;
using BancoDeDados;
using EnvioDeArquivosXML.Base;
using Xunit;

namespace EnvioDeArquivosXML.Tests
{
    /// <summary>
    /// The jobs of PAFECF_EnvioXML (its command-line arguments) through the 005 classes, as the
    /// program's windows call them, against the Bloco X stand-in and the private database.
    /// </summary>
    public class BlocoXTestes : IClassFixture<BlocoXAmbiente>
    {
        /// <summary>
        /// xUnit builds one BlocoXAmbiente for the whole class, so the certificate and working
        /// folder are shared by every test.
        /// </summary>
        private readonly BlocoXAmbiente _a;
        /// <summary>
        /// Passed to every class under test; the generated XML is expected to carry it as
        /// NumeroCredenciamento.
        /// </summary>
        private const string Credenciamento = "SC0123456789";

        public BlocoXTestes(BlocoXAmbiente ambiente) { _a = ambiente; }

        /// <summary>
        /// Movement dates fall inside the Bloco X period, which Empresa starts one month back.
        /// </summary>
        private static DateTime Ontem => DateTime.Today.AddDays(-1);

        /// <summary>
        /// The column name is concatenated into the SQL, while serie and CRZ are bound as ODBC
        /// parameters. The first column of the first row is returned, or null if no row matches.
        /// </summary>
        private static object Reg02(string campo, string serie, int crz) =>
            BlocoXAmbiente.Valor("ECF", "SELECT " + campo + " FROM reg02 WHERE SerieImpressora = ? AND CRZ = ?", serie, crz);

        /// <summary>RZ ECF serie CRZ cred: the Redução Z is generated, signed and saved in Reg02.</summary>
        private string ReducaoZEnviada(string serie, int crz)
        {
            var envio = new EnvioRZ_RequisitoLVIII(serie, crz, Credenciamento, "ECF", _a.Pasta);
            Assert.True(envio.RequisitoLVIII(), envio._Erro);
            // The signed XML is taken from Reg02.Saida, which is where later steps read it from.
            return (string)Reg02("Saida", serie, crz);
        }

        [Fact]
        public void RZ_EnvioGeraAssinaEGuardaAReducaoZ()
        {
            var ie = _a.Empresa();
            var serie = _a.ReducaoZ(7, Ontem);

            var saida = ReducaoZEnviada(serie, 7);

            // Whitespace is kept so the text stays byte-for-byte as signed; reformatting it would
            // make the digest check fail.
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.LoadXml(saida);
            var assinatura = new SignedXml(doc);
            assinatura.LoadXml((XmlElement)doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[0]);
            // With true, only the signature is checked against the certificate's key, not its
            // chain.
            Assert.True(assinatura.CheckSignature(_a.Certificado, true));
            Assert.Equal(ie, doc.SelectSingleNode("/ReducaoZ/Mensagem/Estabelecimento/Ie").InnerText);
            Assert.Equal(Credenciamento, doc.SelectSingleNode("/ReducaoZ/Mensagem/PafEcf/NumeroCredenciamento").InnerText);
            // VendaBrutaDiaria 30.00 from reg02 comes out with a decimal comma and two places; the
            // reg05 quantity 2 appears as "2,000".
            Assert.Equal("30,00", doc.SelectSingleNode("//DadosReducaoZ/VendaBrutaDiaria").InnerText);
            Assert.Equal("2,000", doc.SelectSingleNode("//Produto/Quantidade").InnerText);
            Assert.Equal("7891000100103", doc.SelectSingleNode("//Produto/CodigoGTIN").InnerText);
            Assert.Equal("SALVO EM BANCO PARA GERAR IN LOCO", Reg02("Protocolo", serie, 7));
        }

        [Fact]
        public void RZ_ListaDePendentesLeAsReducoesSemProtocoloDesdeOInicioDoBlocoX()
        {
            _a.Empresa();
            // CRZ 1 lies two months back, before the Bloco X start that Empresa sets one month
            // back, so it is left out.
            var serie = _a.ReducaoZ(1, DateTime.Today.AddMonths(-2));
            BlocoXAmbiente.Sql("ECF", "INSERT INTO reg02 (SerieImpressora, CRZ, DataMov, DataEmissao) VALUES (?, 2, ?, ?), (?, 3, ?, ?)",
                serie, Ontem, Ontem, serie, DateTime.Today, DateTime.Today);
            // CRZ 3 gets a protocol, so only CRZ 2, inside the range and without a protocol, is
            // expected to match.
            BlocoXAmbiente.Sql("ECF", "UPDATE reg02 SET Protocolo = '123' WHERE SerieImpressora = ? AND CRZ = 3", serie);

            // The selection of View/EnvioRZ (RZ conexao serie cred), as the window makes it.
            var banco = new ECF_Banco();
            var pendentes = banco.Reg02_SelecaoRegistro(string.Format("WHERE protocolo = ''  AND SerieImpressora = '{0}' AND DataMov >= '{1}'",
                serie, banco.ObterDataDeInicioDoBlocoX().ToString("yyyy-MM-dd")));

            Assert.Equal(new[] { 2 }, pendentes.Select(r => r.CRZ));
        }

        [Fact]
        public void CONSULTARZ_ArquivoRecusadoGravaASituacaoNaReg02EOErroVaiAoServidorDeLog()
        {
            _a.Empresa();
            var serie = _a.ReducaoZ(8, Ontem);
            var saida = ReducaoZEnviada(serie, 8);
            var transmissao = new TransmissaoInLoco(_a.Pasta);
            transmissao.Enviar(saida);
            // The second send of the same file is refused, and its receipt is the one stored as
            // the protocol.
            var recusado = transmissao.Enviar(saida);
            BlocoXAmbiente.Sql("ECF", "UPDATE reg02 SET Protocolo = ? WHERE SerieImpressora = ?", recusado, serie);

            var consulta = new EnvioRZ_RequisitoLVIII(serie, 8, Credenciamento, "ECF", _a.Pasta);
            // The consultation reads the receipt from Reg02 and writes the situation and message
            // back there.
            Assert.True(consulta.RZ_Conulta(), consulta._Erro);

            Assert.Equal(2, consulta.Retorno.SituacaoProcessamentoCodigo);
            Assert.Equal(2, Convert.ToInt32(Reg02("SituacaoProcessamentoCodigo", serie, 8)));
            Assert.StartsWith("Arquivo já recebido com o recibo", (string)Reg02("Mensagem", serie, 8));
            // View/EnviandoRZ_Aguarde, on a rejected file.
            new JRLogController(serie, consulta.Retorno.Mensagem, "ECF", Credenciamento).EnviarErro();
            // The log service's list is expected to contain this run's random serie, which proves
            // the error was posted.
            var logs = new HttpClient().GetStringAsync(Environment.GetEnvironmentVariable("JRSERVIDOR_URL") + "/api/SacLogs").Result;
            Assert.Contains(serie, logs);
        }

        [Fact]
        public void CANCELARZ_CancelaNoFiscoELimpaOProtocoloDaReg02()
        {
            _a.Empresa();
            var serie = _a.ReducaoZ(9, Ontem);
            var transmissao = new TransmissaoInLoco(_a.Pasta);
            // The accepted receipt is stored so Cancelar has something to cancel.
            var recibo = transmissao.Enviar(ReducaoZEnviada(serie, 9));
            BlocoXAmbiente.Sql("ECF", "UPDATE reg02 SET Protocolo = ? WHERE SerieImpressora = ?", recibo, serie);

            var cancelamento = new EnvioRZ_RequisitoLVIII(serie, 9, Credenciamento, "ECF", _a.Pasta);
            Assert.True(cancelamento.Cancelar(), cancelamento._Erro);

            // After cancelling, the protocol is cleared and the fisco reports situation 3 for the
            // receipt.
            Assert.Equal("", Reg02("Protocolo", serie, 9));
            Assert.Equal(3, transmissao.Situacao(recibo));
            // A second cancel of the same receipt is refused by the fisco.
            BlocoXAmbiente.Sql("ECF", "UPDATE reg02 SET Protocolo = ? WHERE SerieImpressora = ?", recibo, serie);
            var outro = new EnvioRZ_RequisitoLVIII(serie, 9, Credenciamento, "ECF", _a.Pasta);
            // The protocol is written back so the same receipt is cancelled a second time.
            Assert.False(outro.Cancelar());
            Assert.Contains("já cancelado", outro._Erro);
        }

        [Fact]
        public void REPROCESSAR_SoAceitaOArquivoQuandoOErroDeixouDeExistir()
        {
            _a.Empresa();
            var serie = _a.ReducaoZ(11, Ontem);
            var saida = ReducaoZEnviada(serie, 11);
            var transmissao = new TransmissaoInLoco(_a.Pasta);
            var aceito = transmissao.Enviar(saida);
            var recusado = transmissao.Enviar(saida);
            BlocoXAmbiente.Sql("ECF", "UPDATE reg02 SET Protocolo = ? WHERE SerieImpressora = ?", recusado, serie);

            var primeiro = new EnvioRZ_RequisitoLVIII(serie, 11, Credenciamento, "ECF", _a.Pasta);
            // While the first, accepted receipt stands, reprocessing the refused one fails, and
            // the error names the accepted receipt.
            Assert.False(primeiro.Reprocessar());
            Assert.Contains(aceito, primeiro._Erro);

            BlocoXAmbiente.Sql("ECF", "UPDATE reg02 SET Protocolo = ? WHERE SerieImpressora = ?", aceito, serie);
            // Cancelling the accepted receipt removes the reason for the refusal.
            Assert.True(new EnvioRZ_RequisitoLVIII(serie, 11, Credenciamento, "ECF", _a.Pasta).Cancelar());
            BlocoXAmbiente.Sql("ECF", "UPDATE reg02 SET Protocolo = ? WHERE SerieImpressora = ?", recusado, serie);
            var segundo = new EnvioRZ_RequisitoLVIII(serie, 11, Credenciamento, "ECF", _a.Pasta);
            Assert.True(segundo.Reprocessar(), segundo._Erro);

            // Reprocessing keeps the refused receipt as the protocol and changes its situation to
            // 1.
            Assert.Equal(recusado, Reg02("Protocolo", serie, 11));
            Assert.Equal(1, Convert.ToInt32(Reg02("SituacaoProcessamentoCodigo", serie, 11)));
        }

        /// <summary>Products with stock on the date; returns the date.</summary>
        private DateTime Estoque(DateTime data)
        {
            // "789" plus 10 random digits gives a new 13-digit code, so each call adds a product
            // of its own.
            var codigo = "789" + _a.Numero(10);
            BlocoXAmbiente.Sql("RALTERO", "INSERT INTO produtos (CodFabr, Descricao, Cest, ClassFiscal, Unidade, Venda, CodICMS, IPPT, CST2) VALUES (?, 'FEIJÃO PRETO', '1700100', '07133390', 'KG', 8.5, 'T17', 'T', '00')", codigo);
            BlocoXAmbiente.Sql("RALTERO", "INSERT INTO balancofinal (Codigo, Quantidade, DataBalanco) VALUES (?, 12.5, ?)", codigo, data);
            // The entry of 20 units worth 150 is what the XML reports as acquisition, next to a
            // balance of 12.5.
            BlocoXAmbiente.Sql("RALTERO", "INSERT INTO movsaient (Codigo, DataEmissao, EntrSai, Qtd_Cx, QuantUnit, Vlr_Tot_Item) VALUES (?, ?, 'E', 20, 20, 150)", codigo, data);
            return data;
        }

        /// <summary>
        /// Day one of the current month minus one day: the last day of the previous month.
        /// </summary>
        private static DateTime FimDoMesAnterior => new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddDays(-1);

        [Fact]
        public void ESTOQUE_EnviaOEstoqueEGuardaORecibo()
        {
            _a.Empresa();
            var data = Estoque(FimDoMesAnterior);
            var cultura = CultureInfo.CurrentCulture;
            // The send runs under pt-BR, and the finally restores the old culture even if the
            // assert throws, so other tests keep theirs.
            CultureInfo.CurrentCulture = new CultureInfo("pt-BR");
            var envio = new EnvioEstoque_RequisitoLIX(Credenciamento, _a.Pasta);
            try { Assert.True(envio.RequisitoLIX(data), envio._Erro); }
            finally { CultureInfo.CurrentCulture = cultura; }

            Assert.Null(envio._Erro);
            Assert.Equal(1, envio.Retorno.SituacaoProcessamentoCodigo);
            var xml = (string)BlocoXAmbiente.Valor("RALTERO", "SELECT XML FROM estoquexml WHERE Protocolo = ?", envio.Retorno.Protocolo);
            // The accent of "FEIJÃO" is expected to be dropped in the XML.
            Assert.Contains("<Descricao>FEIJAO PRETO</Descricao>", xml);
            Assert.Contains("<QuantidadeTotalAquisicao>20,000</QuantidadeTotalAquisicao>", xml);
            Assert.Contains("<ValorTotalAquisicao>150,00</ValorTotalAquisicao>", xml);
            // CodICMS 'T17' is expected to become a rate of 17,00.
            Assert.Contains("<Aliquota>17,00</Aliquota>", xml);
            Assert.Equal(1, new TransmissaoInLoco(_a.Pasta).Situacao(envio.Retorno.Protocolo));

            // The same object for another date inserts a row of its own; the first one stays.
            var primeiro = envio.Retorno.Protocolo;
            Assert.True(envio.RequisitoLIX(Estoque(FimDoMesAnterior.AddMonths(-6))), envio._Erro);
            Assert.NotNull(BlocoXAmbiente.Valor("RALTERO", "SELECT XML FROM estoquexml WHERE Protocolo = ?", primeiro));
        }

        [Fact]
        public void ESTOQUE_RecusadoPeloFiscoDevolveOErroSemGravar()
        {
            _a.Empresa();
            // A reference date three days ahead makes the fisco refuse the file.
            var data = Estoque(DateTime.Today.AddDays(3));

            var envio = new EnvioEstoque_RequisitoLIX(Credenciamento, _a.Pasta);
            Assert.False(envio.RequisitoLIX(data));

            Assert.Equal(2, envio.Retorno.SituacaoProcessamentoCodigo);
            Assert.Contains("Data de referência do estoque inválida", envio._Erro);
            // A refused file leaves no estoquexml row under its protocol.
            Assert.Equal(0L, Convert.ToInt64(BlocoXAmbiente.Valor("RALTERO", "SELECT COUNT(*) FROM estoquexml WHERE Protocolo = ?", envio.Retorno.Protocolo)));

            // A certificate without its private key: the file cannot be signed and is not sent.
            var pasta = System.IO.Directory.CreateDirectory(System.IO.Path.Combine(_a.Pasta, "semchave")).FullName;
            BlocoXAmbiente.Rodar(pasta, "openssl", "req -x509 -newkey rsa:2048 -nodes -keyout chave.pem -outform DER -out cert.cer -days 30 -subj /CN=SEM_CHAVE");
            BlocoXAmbiente.Rodar(pasta, "certmgr", "-add -c My cert.cer");
            // The company now points to a certificate that has no private key. The next Empresa
            // call puts the test certificate back.
            BlocoXAmbiente.Sql("RALTERO", "UPDATE empresa SET NomeCertificado = ?", new X509Certificate2(System.IO.Path.Combine(pasta, "cert.cer")).SerialNumber);
            envio = new EnvioEstoque_RequisitoLIX(Credenciamento, _a.Pasta);
            Assert.False(envio.RequisitoLIX(Estoque(Ontem)));
            // No file goes out, so the situation stays 0.
            Assert.Equal(0, envio.Retorno.SituacaoProcessamentoCodigo);
        }

        [Fact]
        public void ESTOQUE_PendentesSaoOsEnviosSemProtocolo()
        {
            _a.Empresa();
            BlocoXAmbiente.Sql("RALTERO", "DELETE FROM estoquexml");
            // Two rows have an empty protocol and one has a protocol, so both checks below expect
            // 2.
            BlocoXAmbiente.Sql("RALTERO", "INSERT INTO estoquexml (DataReferencia, Protocolo, XML) VALUES (?, '', ''), (?, '', ''), (?, '142260000000001', '')",
                FimDoMesAnterior, FimDoMesAnterior.AddMonths(-1), FimDoMesAnterior.AddMonths(-2));

            // ESTOQUE cred: View/EnvioEstoque_Pendente's list.
            Assert.Equal(2, new RALTERO_Banco().Produto_SelecaoEnvioEstoqueXML(" WHERE protocolo = '' ").Count);
            // ESTOQUES_PENDENTES_NO_FISCO.
            Assert.Equal(2, new EnvioEstoque_RequisitoLIX(_a.Pasta).ConsultaEstoquesPendentes());
        }

        [Fact]
        public void PROTOCOLO_ConsultaASituacaoEGravaNoEstoque()
        {
            _a.Empresa();
            var envio = new EnvioEstoque_RequisitoLIX(Credenciamento, _a.Pasta);
            Assert.True(envio.RequisitoLIX(Estoque(FimDoMesAnterior.AddMonths(-3))), envio._Erro);
            // Clearing Mensagem means the final assert sees only what ConsultaProtocolo writes.
            BlocoXAmbiente.Sql("RALTERO", "UPDATE estoquexml SET Mensagem = '' WHERE Protocolo = ?", envio.Retorno.Protocolo);

            // The constructor itself makes the consultation; codigoSituacao and _Erro are read
            // right after it.
            var consulta = new ConsultaProtocolo("RALTERO", _a.Pasta, envio.Retorno.Protocolo);

            Assert.Null(consulta._Erro);
            Assert.Equal(1, consulta.codigoSituacao);
            Assert.Equal("Arquivo processado com sucesso.", BlocoXAmbiente.Valor("RALTERO", "SELECT Mensagem FROM estoquexml WHERE Protocolo = ?", envio.Retorno.Protocolo));
        }

        [Fact]
        public void SemEmpresaConfiguradaOsEnviosRecusam()
        {
            _a.SemEmpresa();
            // Each of the three constructors throws the same message when the company tables are
            // empty.
            Assert.Equal("Empresa não configurada no sistema VALLAREN.", Assert.Throws<Exception>(() => new EnvioEstoque_RequisitoLIX(Credenciamento, _a.Pasta)).Message);
            Assert.Equal("Empresa não configurada no sistema VALLAREN.", Assert.Throws<Exception>(() => new ConsultaProtocolo("ECF", _a.Pasta, "1")).Message);
            Assert.Equal("Empresa não configurada no sistema VALLAREN.", Assert.Throws<Exception>(() => new EnvioRZ_RequisitoLVIII("ECF", _a.Pasta)).Message);
        }

        /// <summary>A Redução Z and a stock report rejected by the fisco for the company's IE.</summary>
        private string ComPendencias()
        {
            var ie = _a.Empresa();
            var serie = _a.ReducaoZ(12, Ontem);
            // Sending the file twice gives one refused reduction. A stock date five days ahead
            // gives one refused stock report.
            var saida = ReducaoZEnviada(serie, 12);
            var transmissao = new TransmissaoInLoco(_a.Pasta);
            transmissao.Enviar(saida);
            transmissao.Enviar(saida);
            new EnvioEstoque_RequisitoLIX(Credenciamento, _a.Pasta).RequisitoLIX(Estoque(DateTime.Today.AddDays(5)));
            return serie;
        }

        [Fact]
        public void PENDENCIA_IE_ListaAsPendenciasDoContribuinte()
        {
            var serie = ComPendencias();
            var ie = (string)BlocoXAmbiente.Valor("RALTERO", "SELECT IE_RG FROM empresa");

            var pendencias = new ConsultaPendencia(_a.Pasta).ConsultaPendenciasContribuinte(ie);

            var ecf = Assert.Single(pendencias.Reducoes);
            Assert.Equal(serie, ecf.NumeroFabricacaoEcf);
            Assert.Equal(1, ecf.Pendencias.Single().Quantidade);
            // The refused stock report appears under its reference date in ISO form.
            Assert.Equal(DateTime.Today.AddDays(5).ToString("yyyy-MM-dd"), Assert.Single(pendencias.Estoques).DataReferencia);
        }

        [Fact]
        public void PENDENCIA_JRPDV_GuardaOsEstabelecimentosComPendencias()
        {
            ComPendencias();
            var ie = (string)BlocoXAmbiente.Valor("RALTERO", "SELECT IE_RG FROM empresa");

            var lista = new ConsultaPendencia(_a.Pasta).ConsultarPendenciasDesenvolvedorPafEcf("11222333000181");

            // Other establishments may be listed, so the one with this company's IE is picked.
            var estabelecimento = Assert.Single(lista, e => e.Ie == ie);
            // One refused reduction plus one refused stock report gives 2, which is also stored in
            // clientes_pendenciasblocox.
            Assert.Equal(2, estabelecimento.QuantidadePendencias);
            Assert.Equal(BlocoXAmbiente.NomeCertificado, estabelecimento.NomeEmpresarial);
            Assert.Single(estabelecimento.Pendencias.Reducoes);
            Assert.Equal(2L, Convert.ToInt64(BlocoXAmbiente.Valor("RALTERO", "SELECT QuantidadePendencias FROM clientes_pendenciasblocox WHERE IE = ?", ie)));
        }

        [Fact]
        public void REDUCOES_PENDENTE_NO_FISCO_ContaAsImpressorasComReducaoRecusada()
        {
            var serie = ComPendencias();

            // A new subfolder is used, so nothing saved by earlier tests is in the working folder.
            var envio = new EnvioRZ_RequisitoLVIII("ECF", System.IO.Path.Combine(_a.Pasta, "nova"));

            Assert.Equal(1, envio.Pendencias_ConsultaQuantidadePendente(serie));
            // A serie never sent has no pendency.
            Assert.Equal(0, envio.Pendencias_ConsultaQuantidadePendente("BE0000000000"));
        }
    }
}
