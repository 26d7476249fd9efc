// Stand-in for the NFS-e city-hall web services 012 calls (not the real ones): the sistema.com.br
// service (lot, situation, lot query, Simpliss GerarNfse), Betha's e-nota-contribuinte-ws (lot,
// situation, lot query, cancel) and Publica's (lot, GerarNfse, query by RPS, lot query, cancel, and its
// schema). It checks the signatures and the lots it receives, keeps the lots and the invoices it issues
// from them, and answers the queries and cancellations from what it keeps.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;

namespace Servidores.Nfse
{
    /// <summary>An invoice issued from one RPS.</summary>
    public class Nota
    {
        public int Numero;
        public string Cnpj, Inscricao, RpsNumero, RpsSerie, RpsTipo, CodigoVerificacao, Emissao, Cancelamento;

        public string Xml() =>
            $"<CompNfse><Nfse><InfNfse><Numero>{Numero}</Numero><CodigoVerificacao>{CodigoVerificacao}</CodigoVerificacao><DataEmissao>{Emissao}</DataEmissao>" +
            $"<IdentificacaoRps><Numero>{E(RpsNumero)}</Numero><Serie>{E(RpsSerie)}</Serie><Tipo>{E(RpsTipo)}</Tipo></IdentificacaoRps>" +
            $"<PrestadorServico><IdentificacaoPrestador><Cnpj>{E(Cnpj)}</Cnpj><InscricaoMunicipal>{E(Inscricao)}</InscricaoMunicipal></IdentificacaoPrestador></PrestadorServico></InfNfse></Nfse>" +
            (Cancelamento == null ? "" : $"<NfseCancelamento><Confirmacao><DataHoraCancelamento>{Cancelamento}</DataHoraCancelamento></Confirmacao></NfseCancelamento>") + "</CompNfse>";

        private static string E(string s) => System.Security.SecurityElement.Escape(s ?? "");
    }

    /// <summary>A lot received: processed on receipt, so it holds its invoices.</summary>
    public class Lote
    {
        public string Protocolo, Numero, Cnpj, Recebimento;
        public List<Nota> Notas = new List<Nota>();
    }

    public static class Nfse
    {
        const string Sistema = "http://www.sistema.com.br/Sistema.Ws.Nfse", SistemaNfse = "http://www.sistema.com.br/Nfse/arquivos/nfse_3.xsd";
        const string Betha = "http://www.betha.com.br/e-nota-contribuinte-ws", Publica = "http://service.nfse.integracao.ws.publica/";

        static readonly Dictionary<string, Lote> Lotes = new Dictionary<string, Lote>();
        static readonly List<Nota> Notas = new List<Nota>();
        static long _protocolo = (long)(DateTime.Now - new DateTime(DateTime.Now.Year, 1, 1)).TotalSeconds;

        /// <summary>A refusal: its code and message go into ListaMensagemRetorno.</summary>
        class Recusa : Exception
        {
            public string Codigo;
            public Recusa(string codigo, string mensagem) : base(mensagem) { Codigo = codigo; }
        }

        static string Agora() => DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss");

        static XmlElement Achar(XmlNode raiz, string nome) =>
            (raiz as XmlDocument)?.DocumentElement?.SelectSingleNode($"descendant-or-self::*[local-name()='{nome}']") as XmlElement
            ?? raiz.SelectSingleNode($".//*[local-name()='{nome}']") as XmlElement;

        static string Texto(XmlNode raiz, string nome) => Achar(raiz, nome)?.InnerText.Trim();

        static string Exigir(XmlNode raiz, string nome) =>
            string.IsNullOrEmpty(Texto(raiz, nome)) ? throw new Recusa("E1", $"Elemento {nome} ausente") : Texto(raiz, nome);

        static string Mensagens(Recusa r) =>
            $"<ListaMensagemRetorno><MensagemRetorno><Codigo>{r.Codigo}</Codigo><Mensagem>{System.Security.SecurityElement.Escape(r.Message)}</Mensagem></MensagemRetorno></ListaMensagemRetorno>";

        /// <summary>
        /// Checks each XML-DSig signature within the element against the certificate in its KeyInfo,
        /// taking the element that holds it as its own document, or else the whole message (where the
        /// namespaces its ancestors declare are in scope), whitespace between elements dropped (the
        /// senders save their envelopes indented). With exigida, the element itself must hold one.
        /// </summary>
        static void ConferirAssinaturas(XmlElement raiz, bool exigida)
        {
            var assinaturas = raiz.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl).Cast<XmlElement>().ToList();
            if (exigida && !assinaturas.Any(a => a.ParentNode == raiz))
                throw new Recusa("E2", $"{raiz.LocalName} sem assinatura");
            var todas = raiz.OwnerDocument.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl).Cast<XmlElement>().ToList();
            foreach (var assinatura in assinaturas)
            {
                var dono = (XmlElement)assinatura.ParentNode;
                if (!Valida(dono.OuterXml, d => d.DocumentElement.ChildNodes.OfType<XmlElement>().Last(e => e.LocalName == "Signature" && e.NamespaceURI == SignedXml.XmlDsigNamespaceUrl))
                    && !Valida(raiz.OwnerDocument.OuterXml, d => (XmlElement)d.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[todas.IndexOf(assinatura)]))
                    throw new Recusa("E2", $"Assinatura inválida em {dono.LocalName}");
            }
        }

        static bool Valida(string xml, Func<XmlDocument, XmlElement> assinatura)
        {
            var doc = new XmlDocument { PreserveWhitespace = false };
            doc.LoadXml(xml);
            var signed = new SignedXml(doc);
            signed.LoadXml(assinatura(doc));
            var certificado = signed.KeyInfo.OfType<KeyInfoX509Data>().SelectMany(d => d.Certificates.Cast<System.Security.Cryptography.X509Certificates.X509Certificate2>()).FirstOrDefault();
            // With true as its second argument, CheckSignature verifies the signature against the
            // certificate's key only, so the certificate's chain, dates and key usage go unchecked
            // here, unlike a city service.
            try { return certificado != null && signed.CheckSignature(certificado, true); }
            catch (CryptographicException) { return false; }
        }

        /// <summary>Issues one invoice per RPS of the provider, refusing an RPS it has already issued.</summary>
        static List<Nota> Emitir(string cnpj, string inscricao, IEnumerable<XmlElement> rpss)
        {
            var novas = new List<Nota>();
            foreach (var rps in rpss)
            {
                var id = Achar(rps, "IdentificacaoRps") ?? throw new Recusa("E1", "Elemento IdentificacaoRps ausente");
                var nota = new Nota { Cnpj = cnpj, Inscricao = inscricao, RpsNumero = Exigir(id, "Numero"), RpsSerie = Texto(id, "Serie"), RpsTipo = Texto(id, "Tipo"), Emissao = Agora() };
                if (Notas.Concat(novas).Any(n => n.Cnpj == cnpj && n.RpsNumero == nota.RpsNumero && n.RpsSerie == nota.RpsSerie && n.RpsTipo == nota.RpsTipo))
                    throw new Recusa("E3", $"RPS {nota.RpsNumero} série {nota.RpsSerie} já convertido em NFS-e");
                nota.Numero = Notas.Concat(novas).Where(n => n.Cnpj == cnpj).Select(n => n.Numero).DefaultIfEmpty(0).Max() + 1;
                // The number counts up from 1 for each CNPJ, and the verification code is the
                // first nine hex digits of a SHA-1 over CNPJ, number, RPS number and issue time,
                // where a real city service assigns both itself.
                using (var sha = SHA1.Create())
                    nota.CodigoVerificacao = BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes($"{cnpj}|{nota.Numero}|{nota.RpsNumero}|{nota.Emissao}"))).Replace("-", "").Substring(0, 9);
                novas.Add(nota);
            }
            if (novas.Count == 0) throw new Recusa("E1", "Nenhum RPS recebido");
            Notas.AddRange(novas);
            return novas;
        }

        /// <summary>Takes a LoteRps: its provider, count and RPS; keeps the lot under a new protocol.</summary>
        static Lote Receber(XmlNode mensagem)
        {
            // A faulty lot or RPS is refused at sending, with no lot kept, where a city service
            // gives a protocol first and reports the errors later through the situation and lot
            // queries.
            var loteRps = Achar(mensagem, "LoteRps") ?? throw new Recusa("E1", "Elemento LoteRps ausente");
            var rpss = loteRps.SelectNodes(".//*[local-name()='Rps']").Cast<XmlElement>().ToList();
            var quantidade = Texto(loteRps, "QuantidadeRps");
            if (quantidade != null && quantidade != rpss.Count.ToString())
                throw new Recusa("E1", $"QuantidadeRps {quantidade} difere dos {rpss.Count} RPS do lote");
            var lote = new Lote { Protocolo = (++_protocolo).ToString("000000000000"), Numero = Exigir(loteRps, "NumeroLote"), Cnpj = Exigir(loteRps, "Cnpj"), Recebimento = Agora() };
            lote.Notas = Emitir(lote.Cnpj, Texto(loteRps, "InscricaoMunicipal"), rpss);
            Lotes[lote.Protocolo] = lote;
            return lote;
        }

        /// <summary>The lot of the protocol, if it belongs to the CNPJ asked for.</summary>
        static Lote Consultar(XmlNode mensagem)
        {
            var protocolo = Exigir(mensagem, "Protocolo");
            if (!Lotes.TryGetValue(protocolo, out var lote) || lote.Cnpj != Texto(Achar(mensagem, "Prestador") ?? mensagem, "Cnpj"))
                throw new Recusa("E4", $"Protocolo {protocolo} não encontrado para o prestador");
            return lote;
        }

        /// <summary>Cancels the invoice a Pedido names; gives the confirmation.</summary>
        static string Cancelar(XmlNode mensagem)
        {
            var pedido = Achar(mensagem, "Pedido") ?? throw new Recusa("E1", "Elemento Pedido ausente");
            ConferirAssinaturas(pedido, true);
            var id = Achar(pedido, "IdentificacaoNfse") ?? throw new Recusa("E1", "Elemento IdentificacaoNfse ausente");
            var numero = Exigir(id, "Numero");
            var cnpj = Exigir(id, "Cnpj");
            var nota = Notas.FirstOrDefault(n => n.Cnpj == cnpj && n.Numero.ToString() == numero) ?? throw new Recusa("E5", $"NFS-e {numero} não encontrada");
            if (nota.Cancelamento != null) throw new Recusa("E6", $"NFS-e {numero} já cancelada");
            nota.Cancelamento = Agora();
            return $"<Cancelamento><Confirmacao>{pedido.OuterXml}<InfConfirmacaoCancelamento><Sucesso>true</Sucesso><DataHora>{nota.Cancelamento}</DataHora></InfConfirmacaoCancelamento></Confirmacao></Cancelamento>";
        }

        // ---- sistema.com.br: <Op xmlns=Sistema> ... <pParam><P1/><P2/></pParam>; reply <OpResponse><OpResult> ----

        static string RespostaSistema(string operacao, Func<string> corpo)
        {
            string conteudo;
            try { conteudo = corpo(); }
            catch (Recusa r) { conteudo = Mensagens(r).Replace("<ListaMensagemRetorno>", $"<ListaMensagemRetorno xmlns=\"{SistemaNfse}\">"); }
            return $"<{operacao}Response xmlns=\"{Sistema}\"><{operacao}Result>{conteudo}</{operacao}Result></{operacao}Response>";
        }

        /// <summary>P1 must be the provider's CNPJ, P2 its password.</summary>
        static void Credenciais(XmlElement operacao, string cnpj)
        {
            var param = Achar(operacao, "pParam");
            // Any non-empty P2 is accepted, since no password is kept here to compare, so only a
            // P1 that differs from the lot's or query's CNPJ is refused.
            if (param == null || Texto(param, "P1") != cnpj || string.IsNullOrEmpty(Texto(param, "P2")))
                throw new Recusa("E7", "Credenciais (pParam) ausentes ou de outro CNPJ");
        }

        static string N(string nome, object valor) => $"<{nome} xmlns=\"{SistemaNfse}\">{valor}</{nome}>";

        // ---- Betha: the message is the body's element; reply <e:...Resposta> ----

        static string RespostaBetha(string resposta, Func<string> corpo)
        {
            string conteudo;
            try { conteudo = corpo(); }
            catch (Recusa r) { conteudo = Mensagens(r); }
            return $"<e:{resposta} xmlns:e=\"{Betha}\">{conteudo}</e:{resposta}>";
        }

        [Operacao("NFSE", "EnviarLoteRpsEnvio")]
        static string BethaEnviarLote(Contexto c, XmlElement operacao, XmlElement header) =>
            RespostaBetha("EnviarLoteRpsResposta", () =>
            {
                ConferirAssinaturas(operacao, false);
                var lote = Receber(operacao);
                return $"<NumeroLote>{lote.Numero}</NumeroLote><DataRecebimento>{lote.Recebimento}</DataRecebimento><Protocolo>{lote.Protocolo}</Protocolo>";
            });

        /// <summary>
        /// Situation 4 is always given, because lots are issued as they are received, whereas a
        /// city service reports each lot's state as it is processed.
        /// </summary>
        [Operacao("NFSE", "ConsultarSituacaoLoteRpsEnvio")]
        static string BethaSituacao(Contexto c, XmlElement operacao, XmlElement header) =>
            RespostaBetha("ConsultarSituacaoLoteRpsResposta", () => { var lote = Consultar(operacao); return $"<NumeroLote>{lote.Numero}</NumeroLote><Situacao>4</Situacao>"; });

        [Operacao("NFSE", "ConsultarLoteRpsEnvio")]
        static string BethaConsultarLote(Contexto c, XmlElement operacao, XmlElement header) =>
            RespostaBetha("ConsultarLoteRpsResposta", () => "<ListaNfse>" + string.Concat(Consultar(operacao).Notas.Select(n => n.Xml())) + "</ListaNfse>");

        // ---- Publica: <ser:Op><XML><![CDATA[message]]></XML></ser:Op>; reply <ns2:OpResponse><return>escaped</return> ----

        static string RespostaPublica(XmlElement operacao, string resposta, Func<XmlDocument, string> corpo)
        {
            string conteudo;
            try
            {
                var mensagem = new XmlDocument { PreserveWhitespace = false };
                try { mensagem.LoadXml(Texto(operacao, "XML") ?? ""); }
                catch (XmlException e) { throw new Recusa("E1", "XML inválido: " + e.Message); }
                conteudo = corpo(mensagem);
            }
            catch (Recusa r) { conteudo = Mensagens(r); }
            var xml = $"<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?><{resposta}>{conteudo}</{resposta}>";
            return $"<ns2:{operacao.LocalName}Response xmlns:ns2=\"{Publica}\"><return>{System.Security.SecurityElement.Escape(xml)}</return></ns2:{operacao.LocalName}Response>";
        }

        static string PublicaEnviarLote(XmlElement operacao) =>
            RespostaPublica(operacao, "EnviarLoteRpsResposta", m =>
            {
                ConferirAssinaturas(m.DocumentElement, true);
                var lote = Receber(m);
                return $"<NumeroLote>{lote.Numero}</NumeroLote><DataRecebimento>{lote.Recebimento}</DataRecebimento><Protocolo>{lote.Protocolo}</Protocolo>";
            });

        static string PublicaGerar(XmlElement operacao) =>
            RespostaPublica(operacao, "GerarNfseResposta", m =>
            {
                var rps = Achar(m, "Rps") ?? throw new Recusa("E1", "Elemento Rps ausente");
                ConferirAssinaturas(rps, true);
                var prestador = Achar(rps, "Prestador") ?? rps;
                return "<ListaNfse>" + string.Concat(Emitir(Exigir(prestador, "Cnpj"), Texto(prestador, "InscricaoMunicipal"), new[] { rps }).Select(n => n.Xml())) + "</ListaNfse>";
            });

        [Operacao("NFSE", "ConsultarNfsePorRps")]
        static string PublicaConsultarRps(Contexto c, XmlElement operacao, XmlElement header) =>
            RespostaPublica(operacao, "ConsultarNfseRpsResposta", m =>
            {
                ConferirAssinaturas(m.DocumentElement, true);
                var id = Achar(m, "IdentificacaoRps") ?? throw new Recusa("E1", "Elemento IdentificacaoRps ausente");
                var cnpj = Exigir(Achar(m, "Prestador") ?? m.DocumentElement, "Cnpj");
                var nota = Notas.FirstOrDefault(n => n.Cnpj == cnpj && n.RpsNumero == Texto(id, "Numero") && n.RpsSerie == Texto(id, "Serie") && n.RpsTipo == Texto(id, "Tipo"))
                    ?? throw new Recusa("E5", $"Nenhuma NFS-e para o RPS {Texto(id, "Numero")}");
                return nota.Xml();
            });

        // ---- operations whose name stands in more than one service: told apart by namespace ----

        [Operacao("NFSE", "RecepcionarLoteRps")]
        static string RecepcionarLoteRps(Contexto c, XmlElement operacao, XmlElement header) =>
            operacao.NamespaceURI == Publica ? PublicaEnviarLote(operacao) : RespostaSistema("RecepcionarLoteRps", () =>
            {
                var lote = Achar(operacao, "LoteRps") ?? throw new Recusa("E1", "Elemento LoteRps ausente");
                Credenciais(operacao, Texto(lote, "Cnpj"));
                ConferirAssinaturas(operacao, false);
                var recebido = Receber(operacao);
                return N("NumeroLote", recebido.Numero) + N("DataRecebimento", recebido.Recebimento) + N("Protocolo", recebido.Protocolo);
            });

        [Operacao("NFSE", "ConsultarSituacaoLoteRps")]
        static string ConsultarSituacaoLoteRps(Contexto c, XmlElement operacao, XmlElement header) =>
            RespostaSistema("ConsultarSituacaoLoteRps", () =>
            {
                var lote = Consultar(operacao);
                Credenciais(operacao, lote.Cnpj);
                // The same fixed situation 4 as in BethaSituacao.
                return N("NumeroLote", lote.Numero) + N("Situacao", 4);
            });

        [Operacao("NFSE", "ConsultarLoteRps")]
        static string ConsultarLoteRps(Contexto c, XmlElement operacao, XmlElement header) =>
            operacao.NamespaceURI == Publica
            ? RespostaPublica(operacao, "ConsultarLoteRpsResposta", m =>
            {
                ConferirAssinaturas(m.DocumentElement, true);
                return "<ListaNfse>" + string.Concat(Consultar(m).Notas.Select(n => n.Xml())) + "</ListaNfse>";
            })
            : RespostaSistema("ConsultarLoteRps", () =>
            {
                var lote = Consultar(operacao);
                Credenciais(operacao, lote.Cnpj);
                return $"<ListaNfse xmlns=\"{SistemaNfse}\">" + string.Concat(lote.Notas.Select(n => n.Xml())) + "</ListaNfse>";
            });

        [Operacao("NFSE", "GerarNfse")]
        static string GerarNfse(Contexto c, XmlElement operacao, XmlElement header) =>
            operacao.NamespaceURI == Publica ? PublicaGerar(operacao) : RespostaSistema("GerarNfse", () =>
            {
                var declaracao = Achar(operacao, "InfDeclaracaoPrestacaoServico") ?? throw new Recusa("E1", "Elemento InfDeclaracaoPrestacaoServico ausente");
                ConferirAssinaturas((XmlElement)declaracao.ParentNode, true);
                var prestador = Achar(declaracao, "Prestador") ?? declaracao;
                var notas = Emitir(Exigir(prestador, "Cnpj"), Texto(prestador, "InscricaoMunicipal"), new[] { declaracao });
                return $"<ListaNfse xmlns=\"{SistemaNfse}\">" + string.Concat(notas.Select(n => n.Xml())) + "</ListaNfse>";
            });

        [Operacao("NFSE", "CancelarNfse")]
        static string CancelarNfse(Contexto c, XmlElement operacao, XmlElement header) =>
            operacao.NamespaceURI == Publica
            ? RespostaPublica(operacao, "CancelarNfseResposta", m => Cancelar(m))
            : RespostaBetha("CancelarNfseResposta", () => Cancelar(Achar(operacao, "nfseDadosMsg") ?? operacao));

        /// <summary>The schema Publica publishes for its messages (the part 012 validates against).</summary>
        [Rota("NFSE", "GET", "/nfse/schema_nfse_v03.xsd")]
        static void Esquema(Contexto c) => c.Responder(Esquemas.PublicaV03, "text/xml");
    }
}
