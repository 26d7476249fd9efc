/*
 * Exercises each download and manifest action end to end against the database and the SEFAZ
 * substitute held by Ambiente, wiring the services the way the main window does. Each test seeds
 * notes or distributed documents through Ambiente, calls Iniciar to load the company, certificate
 * and the shared nfeDownloadNF, and then drives DistDFeIntServices, EventoServicos or
 * nfeDownloadNF. Results are checked by querying the manifestonfe and manifestonfe_nsu tables, the
 * company's timestamp columns, the log and the files written under the DownloadXML folder. Iniciar
 * must run before Distribuicao or Download, because both read the fields it sets.
 */
using System;
using System.IO;
using System.Linq;
using WebServiceNFe.Compartilhado;
using WebServiceNFe.Dominio;
using WebServiceNFe.Dominio.Enum;
using WebServiceNFe.Dominio.Eventos;
using WebServiceNFe.Repositorio;
using WebServiceNFe.Servicos;
using Xunit;

namespace WebServiceNFe.Tests
{
    /// <summary>
    /// Cada ação do DownloadXMLApp pelo mesmo caminho que a MainWindow segue, contra o banco RALTERO e o
    /// substituto da SEFAZ.
    /// </summary>
    public class TrabalhosTestes
    {
        /// <summary>
        /// xUnit builds a new class instance for every test, so each test gets its own Ambiente.
        /// </summary>
        private readonly Ambiente _a = new Ambiente();
        private Empresa _empresa;
        private System.Security.Cryptography.X509Certificates.X509Certificate2 _certificado;

        /// <summary>
        /// Como a MainWindow: a empresa, o seu certificado e o nfeDownloadNF. O certificado do .pfx é o passado
        /// adiante, pois o Mono não devolve a chave privada do que tira da store (os clientes o acham nela pelo
        /// número de série).
        /// </summary>
        private void Iniciar()
        {
            _empresa = new Empresa(_a.Banco);
            // Checks that the store lookup by the company's saved certificate still finds the same
            // thumbprint, so a mismatch fails here before any action runs.
            Assert.Equal(Ambiente.Certificado.Thumbprint, new CertificadoDigital(_empresa).Selecionar().Thumbprint);
            _certificado = Ambiente.Certificado;
            _download = new nfeDownloadNF(EAmiente.Producao, 91, _a.Banco, _empresa, _certificado);
        }

        /// <summary>
        /// Set only by Iniciar; Download returns this same instance, so every call within one test
        /// shares it.
        /// </summary>
        private nfeDownloadNF _download;
        /// <summary>
        /// Builds a fresh service on each call, reading _empresa and _certificado, so it is only
        /// valid after Iniciar.
        /// </summary>
        private DistDFeIntServices Distribuicao() => new DistDFeIntServices(_a.Banco, _empresa, _certificado, EAmiente.Producao);
        private nfeDownloadNF Download() => _download;
        /// <summary>
        /// Reads the last event code stored for a note; tests compare it with 0, 1 or an
        /// ETipoEvento value cast to int.
        /// </summary>
        private static int Codigo(string chave) => Convert.ToInt32(Ambiente.Valor("SELECT UltimoEventoCodigo FROM manifestonfe WHERE Chave = ?", chave));
        /// <summary>
        /// Counts the distributed documents stored for one key under one schema name, such as
        /// procNFe_v4.00.xsd or procEventoNFe_v1.00.xsd.
        /// </summary>
        private static int Documentos(string chave, string tipo) => Convert.ToInt32(Ambiente.Valor("SELECT COUNT(*) FROM manifestonfe_nsu WHERE Chave = ? AND Tipo = ?", chave, tipo));

        [Fact]
        public void Certificado_GravadoNaEmpresa_EhOUsadoNasAcoes()
        {
            // Blanks the stored certificate first, so the assertions can only pass if
            // SalvarCertificado wrote it.
            Ambiente.Executar("UPDATE empresa SET NomeCertificado = ''");
            new Empresa(_a.Banco).SalvarCertificado(Ambiente.Certificado.Thumbprint);

            var empresa = new Empresa(_a.Banco);

            Assert.Equal(Ambiente.Certificado.Thumbprint, empresa.Certificado);
            Assert.Equal(Ambiente.Certificado.Thumbprint, new CertificadoDigital(empresa).Selecionar().Thumbprint);
        }

        [Fact]
        public void Manifesto_SincronizaPorNSUEmPaginas_GravaResumos()
        {
            // Creates 51 notes, only the first with value 1234.56, so that note's fields can be
            // told apart from the rest.
            var chaves = Enumerable.Range(0, 51).Select(i => _a.NovaNFe(i == 0 ? "1234.56" : "10.00")).ToList();
            Iniciar();
            // A failure earlier on the same connection does not stop the saves that follow.
            _a.Banco.Selecao("SELECT ColunaAusente FROM empresa");

            Distribuicao().PuxarEventosVinculadosAoCNPJ();

            var nota = Ambiente.Consultar("SELECT * FROM manifestonfe WHERE Chave = ?", chaves[0]).Rows[0];
            Assert.Equal(1234.56m, Convert.ToDecimal(nota["Valor"]));
            // Substring(6, 14) takes the fourteen characters starting at index 6 of the key, the
            // emitter CNPJ, which also forms the supplier name.
            Assert.Equal("FORNECEDOR " + chaves[0].Substring(6, 14), nota["Nome"]);
            Assert.Equal(chaves[0].Substring(6, 14), nota["Cnpj"]);
            Assert.Equal(51L, Convert.ToInt64(Ambiente.Valor("SELECT COUNT(*) FROM manifestonfe_nsu WHERE Tipo = 'resNFe_v1.01.xsd'")));
            // 51 delivered summaries with a highest NSU of 51 shows every document was fetched and
            // none was skipped.
            Assert.Equal(51L, Convert.ToInt64(Ambiente.Valor("SELECT MAX(NSU) FROM manifestonfe_nsu")));
            Assert.NotEqual(DBNull.Value, Ambiente.Valor("SELECT Manifesto_UltimaSincronizacao FROM empresa"));
        }

        [Fact]
        public void Sincroniza_DoZero_ContinuaDoUltimoNSUGravado()
        {
            var chaves = Enumerable.Range(0, 3).Select(i => _a.NovaNFe("10.00")).ToList();
            // Stores NSU 2 beforehand, so a consultation asked to start at 0 must resume after 2:
            // NSU 1 must stay absent and NSU 3 must be saved.
            Ambiente.Executar("INSERT INTO manifestonfe_nsu (Chave, NSU) VALUES (?, 2)", chaves[1]);
            Iniciar();

            Download().ConsultaDocumentos(0);

            Assert.Equal(0L, Convert.ToInt64(Ambiente.Valor("SELECT COUNT(*) FROM manifestonfe_nsu WHERE NSU = 1")));
            Assert.Equal(1L, Convert.ToInt64(Ambiente.Valor("SELECT COUNT(*) FROM manifestonfe_nsu WHERE NSU = 3")));
        }

        [Fact]
        public void Manifesto_SemDocumentosNovos_137DepoisConsumoIndevido656()
        {
            Iniciar();

            // Two queries in a row with nothing to distribute must each raise AlertaException, the
            // first carrying 137 and the second 656 in its message.
            var nenhum = Assert.Throws<AlertaException>(() => Distribuicao().PuxarEventosVinculadosAoCNPJ());
            var deNovo = Assert.Throws<AlertaException>(() => Distribuicao().PuxarEventosVinculadosAoCNPJ());

            Assert.Contains("137", nenhum.Message);
            Assert.Contains("656", deNovo.Message);
        }

        [Fact]
        public void PuxarPorNSU_DepoisDoManifestoEDaCiencia_TrazNovasEAtualizaAsGravadas()
        {
            var gravadas = new[] { _a.NovaNFe(), _a.NovaNFe() };
            Iniciar();
            Distribuicao().PuxarEventosVinculadosAoCNPJ();
            // Registers the ciência for every stored note, so only notes created after this point
            // should later lack it.
            foreach (var nota in new ManifestoNFeRepositorio(_a.Banco, _empresa).ListaDeNotasSemCienciaDeOperacao())
                new EventoServicos(new CienciaDaOperacao(_empresa, _certificado, EAmiente.Producao, _a.Banco), _a.Banco).EventoOPeracao(nota.Chave, "");
            var novas = new[] { _a.NovaNFe("987.65"), _a.NovaNFe() };
            EventoDoEmitente(gravadas[0], "110110");
            EventoDoEmitente(gravadas[1], "110111");

            // Pulling twice checks that a repeated pull still leaves one procNFe and two
            // procEvento documents per stored note.
            Distribuicao().PuxarEventosVinculadosAoCNPJPorNSU();
            Distribuicao().PuxarEventosVinculadosAoCNPJPorNSU();

            Assert.All(gravadas, c => Assert.Equal(1, Documentos(c, "procNFe_v4.00.xsd")));
            Assert.All(gravadas, c => Assert.Equal(2, Documentos(c, "procEventoNFe_v1.00.xsd")));
            // The stored notes keep code 1 even though a cancellation was distributed for the
            // second one.
            Assert.All(gravadas, c => Assert.Equal(1, Codigo(c)));
            var nova = Ambiente.Consultar("SELECT * FROM manifestonfe WHERE Chave = ?", novas[0]).Rows[0];
            Assert.Equal(987.65m, Convert.ToDecimal(nova["Valor"]));
            Assert.Equal(novas[0].Substring(6, 14), nova["Cnpj"]);
            Assert.NotEqual(DBNull.Value, Ambiente.Valor("SELECT Manifesto_UltimaSincronizacaoPorNSU FROM empresa"));
            // After the pull, only the two new notes are listed without ciência.
            Assert.Equal(novas.OrderBy(c => c), new ManifestoNFeRepositorio(_a.Banco, _empresa).ListaDeNotasSemCienciaDeOperacao().Select(n => n.Chave).OrderBy(c => c));
        }

        /// <summary>Um evento do emitente (CC-e 110110, cancelamento 110111) registrado na NF-e, como a SEFAZ o distribui.</summary>
        private static void EventoDoEmitente(string chave, string tpEvento) => Ambiente.Entregar(
            $"<procEventoNFe xmlns=\"http://www.portalfiscal.inf.br/nfe\" versao=\"1.00\"><evento versao=\"1.00\"><infEvento Id=\"ID{tpEvento}{chave}01\">"
            + $"<cOrgao>35</cOrgao><tpAmb>1</tpAmb><CNPJ>{chave.Substring(6, 14)}</CNPJ><chNFe>{chave}</chNFe><dhEvento>{DateTime.Now:yyyy-MM-ddTHH:mm:sszzz}</dhEvento>"
            + $"<tpEvento>{tpEvento}</tpEvento><nSeqEvento>1</nSeqEvento><verEvento>1.00</verEvento></infEvento></evento>"
            + $"<retEvento versao=\"1.00\"><infEvento><cStat>135</cStat><chNFe>{chave}</chNFe><tpEvento>{tpEvento}</tpEvento><nSeqEvento>1</nSeqEvento></infEvento></retEvento></procEventoNFe>");

        [Fact]
        public void Ciencia_TodasAsNotasSemEvento_Registradas()
        {
            var chaves = new[] { _a.NovaNFe(), _a.NovaNFe() };
            Iniciar();
            Distribuicao().PuxarEventosVinculadosAoCNPJ();

            foreach (var nota in new ManifestoNFeRepositorio(_a.Banco, _empresa).ListaDeNotasSemCienciaDeOperacao())
                Assert.Equal(135, new EventoServicos(new CienciaDaOperacao(_empresa, _certificado, EAmiente.Producao, _a.Banco), _a.Banco).EventoOPeracao(nota.Chave, ""));

            Assert.All(chaves, c => Assert.Equal(1, Codigo(c)));
            // Registering events must stamp the company's last event time.
            Assert.NotEqual(DBNull.Value, Ambiente.Valor("SELECT Manifesto_DataHoraDoUltimoEvento FROM empresa"));
        }

        [Fact]
        public void DownloadXML_PorChaveEPendentes_GravaANFeProcessada()
        {
            var porChave = _a.NovaNFe();
            var pendente = _a.NovaNFe();
            Iniciar();
            Distribuicao().PuxarEventosVinculadosAoCNPJ();
            // Only the pending note receives the ciência, so it can only be fetched by
            // DownloadXMLPendentes, while the other is fetched directly by key.
            new EventoServicos(new CienciaDaOperacao(_empresa, _certificado, EAmiente.Producao, _a.Banco), _a.Banco).EventoOPeracao(pendente, "");

            Download().BaixarChave(new NotaFiscalEletronica { Chave = porChave });
            Download().DownloadXMLPendentes();

            Assert.Equal(1, Codigo(porChave));
            Assert.All(new[] { porChave, pendente }, c => Assert.Equal(1, Documentos(c, "procNFe_v4.00.xsd")));
            // The processed NF-e is also written to disk as DownloadXML/<key>.xml under
            // Ambiente.Pasta.
            Assert.Contains(porChave, File.ReadAllText(Path.Combine(Ambiente.Pasta, "DownloadXML", porChave + ".xml")));
        }

        [Fact]
        public void DownloadXML_NFeCancelada653_MarcaOperacaoNaoRealizada()
        {
            var chave = _a.NovaNFe();
            var emitente = chave.Substring(6, 14);
            // Distributes a 110111 event for the key before syncing, so downloading that key finds
            // the note cancelled.
            Ambiente.Entregar("<procEventoNFe xmlns=\"http://www.portalfiscal.inf.br/nfe\" versao=\"1.00\"><evento versao=\"1.00\">"
                + $"<infEvento Id=\"ID110111{chave}01\"><cOrgao>35</cOrgao><tpAmb>1</tpAmb><CNPJ>{emitente}</CNPJ><chNFe>{chave}</chNFe>"
                + "<tpEvento>110111</tpEvento><nSeqEvento>1</nSeqEvento></infEvento></evento><retEvento versao=\"1.00\"><infEvento><cStat>135</cStat>"
                + $"<chNFe>{chave}</chNFe><tpEvento>110111</tpEvento></infEvento></retEvento></procEventoNFe>");
            Iniciar();
            Distribuicao().PuxarEventosVinculadosAoCNPJ();

            // The note is passed in already marked with ciência; the download must move it to
            // OperacaoNaoRealizada and store no procNFe.
            Download().BaixarChave(new NotaFiscalEletronica { Chave = chave, UltimoEventoCodigo = ETipoEvento.CienciaDaOperacaoPeloDestinatario });

            Assert.Equal((int)ETipoEvento.OperacaoNaoRealizada, Codigo(chave));
            Assert.Equal(0, Documentos(chave, "procNFe_v4.00.xsd"));
        }

        [Fact]
        public void Confirmacao_Registrada_VoltaNaSincronizacao()
        {
            var chave = _a.NovaNFe();
            Iniciar();
            Distribuicao().PuxarEventosVinculadosAoCNPJ();

            Download().ConfirmaOperacao(chave);
            // Clears every note's code, so the next sync must rebuild the confirmation from the
            // distributed procEvento alone.
            Ambiente.Executar("UPDATE manifestonfe SET UltimoEventoCodigo = 0");
            Distribuicao().PuxarEventosVinculadosAoCNPJ();

            Assert.Equal((int)ETipoEvento.ConfirmacaoDeOperacaoPeloDestinatario, Codigo(chave));
            // Exactly one procEvento document is stored for the key after the sync.
            Assert.Equal(1, Documentos(chave, "procEventoNFe_v1.00.xsd"));
        }

        [Fact]
        public void NaoRealizado_ComJustificativa_Registrado()
        {
            var chave = _a.NovaNFe();
            Iniciar();
            Distribuicao().PuxarEventosVinculadosAoCNPJ();

            // The justification text is passed along with the non-realization event for the note.
            Download().OperacaoNaoRealizada(chave, "Mercadoria devolvida ao transportador");

            Assert.Equal((int)ETipoEvento.OperacaoNaoRealizada, Codigo(chave));
        }

        [Fact]
        public void Evento_Rejeitado_NaoMudaANotaEGuardaOsArquivos()
        {
            // A random key that was never issued through NovaNFe, inserted straight into
            // manifestonfe, so the confirmation event is expected to be rejected.
            var chave = "35" + Ambiente.Digitos(42);
            Ambiente.Executar("INSERT INTO manifestonfe (Chave) VALUES (?)", chave);
            Iniciar();

            Download().ConfirmaOperacao(chave);

            // On rejection the code stays 0, the log records cStat 217 and the returned event is
            // still saved as EventoChave_<key>.xml.
            Assert.Equal(0, Codigo(chave));
            Assert.Contains("cStat : 217", Ambiente.Log);
            Assert.True(File.Exists(Path.Combine(Ambiente.Pasta, "DownloadXML", "EventoChave_" + chave + ".xml")));

            // An instance for the test environment sends its events there.
            new nfeDownloadNF(EAmiente.Homologacao, 91, _a.Banco, _empresa, _certificado).ConfirmaOperacao(chave);
            // The saved outgoing event file for the key must contain tpAmb 2.
            Assert.Contains("<tpAmb>2</tpAmb>", File.ReadAllText(Path.Combine(Ambiente.Pasta, "DownloadXML", "EventoEnvioChave_" + chave + ".xml")));
        }
    }
}
