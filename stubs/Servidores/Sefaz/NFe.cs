// Stand-in for the states' NF-e/NFC-e 4.00 web services (not the real ones): authorization (enviNFe,
// synchronous and asynchronous, then consReciNFe by receipt), consSitNFe, the issuer's events (cancel
// 110111, CC-e 110110), inutNFe and ConsCad. Each checks what a SEFAZ checks (signature, access key and
// its check digit, the document's state), issues receipts and protocols, keeps what it accepted (in
// Comum) and answers later queries from it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;

namespace Servidores.Sefaz
{
    public static class NFe
    {
        private const string Versao = "SEFAZ-Substituto";

        /// <summary>The protNFe of each lot, by receipt number (asynchronous lots answer consReciNFe from it).</summary>
        private static readonly Dictionary<string, (string tpAmb, string cUF, string dhRecbto, List<string> protocolos)> _lotes = new Dictionary<string, (string, string, string, List<string>)>();
        /// <summary>The receipt of the lot that authorized each key (for the duplicity message).</summary>
        private static readonly Dictionary<string, string> _reciboDaChave = new Dictionary<string, string>();
        /// <summary>Voided number ranges: CNPJ, model, series, first and last number.</summary>
        private static readonly List<(string cnpj, int mod, int serie, long ini, long fin)> _inutilizadas = new List<(string, int, int, long, long)>();
        private static long _recibo;

        private static string Resultado(XmlElement mensagem, string conteudo) =>
            $"<nfeResultMsg xmlns=\"{((XmlElement)mensagem.ParentNode).NamespaceURI}\">{conteudo}</nfeResultMsg>";

        /// <summary>The check digit of an access key: modulus 11 with weights 2 to 9 from the right.</summary>
        public static bool ChaveValida(string chave)
        {
            if (chave == null || chave.Length != 44 || !chave.All(char.IsDigit)) return false;
            int soma = 0, peso = 2;
            for (int i = 42; i >= 0; i--)
            {
                soma += (chave[i] - '0') * peso;
                peso = peso == 9 ? 2 : peso + 1;
            }
            int dv = 11 - soma % 11;
            return (dv >= 10 ? 0 : dv) == chave[43] - '0';
        }

        private static int Numero(string texto) => int.TryParse(texto, out var n) ? n : -1;

        /// <summary>Checks one NF-e of a lot and, when all is right, authorizes and keeps it. Gives its protNFe.</summary>
        private static string Autorizar(XmlElement nfe, string recibo, string dhRecbto)
        {
            var inf = (XmlElement)nfe.GetElementsByTagName("infNFe", Comum.NsNFe)[0];
            var chave = inf.GetAttribute("Id").Replace("NFe", "");
            var tpAmb = Comum.Valor(inf, "tpAmb");
            var emit = (XmlElement)inf.GetElementsByTagName("emit", Comum.NsNFe)[0];
            var cnpj = Comum.Valor(emit, "CNPJ") ?? Comum.Valor(emit, "CPF") ?? "";
            var dhEmi = Comum.Valor(inf, "dhEmi") ?? "";
            var montada = Comum.Valor(inf, "cUF") + (dhEmi.Length >= 7 ? dhEmi.Substring(2, 2) + dhEmi.Substring(5, 2) : "") + cnpj.PadLeft(14, '0')
                + Numero(Comum.Valor(inf, "mod")).ToString("00") + Numero(Comum.Valor(inf, "serie")).ToString("000") + Numero(Comum.Valor(inf, "nNF")).ToString("000000000")
                + Comum.Valor(inf, "tpEmis") + Comum.Valor(inf, "cNF") + Comum.Valor(inf, "cDV");
            long nNF = Numero(Comum.Valor(inf, "nNF"));
            string cStat, xMotivo, nProt = null;
            // Only the check digit, the key's match with its fields, duplicity and a voided number
            // decide here; the real SEFAZ applies many more rules, such as schema, the issuer's
            // registration, dates and totals, before it authorizes.
            if (!ChaveValida(chave)) { cStat = "236"; xMotivo = "Rejeição: Chave de Acesso com dígito verificador inválido"; }
            else if (montada != chave) { cStat = "502"; xMotivo = "Rejeição: Erro na Chave de Acesso - Campo Id não corresponde à concatenação dos campos correspondentes"; }
            else if (Comum.Notas.TryGetValue(chave, out var anterior))
            {
                cStat = "204";
                _reciboDaChave.TryGetValue(chave, out var reciboAnterior);
                xMotivo = $"Rejeição: Duplicidade de NF-e [chNFe:{chave}][nProt:{Comum.Valor(anterior, "nProt")}][nRec:{reciboAnterior}]";
            }
            else if (_inutilizadas.Any(i => i.cnpj == cnpj && i.mod == Numero(Comum.Valor(inf, "mod")) && i.serie == Numero(Comum.Valor(inf, "serie")) && nNF >= i.ini && nNF <= i.fin))
            { cStat = "206"; xMotivo = "Rejeição: NF-e já está inutilizada na Base de dados da SEFAZ"; }
            else { cStat = "100"; xMotivo = "Autorizado o uso da NF-e"; nProt = Comum.NovoProtocolo(Comum.Valor(inf, "cUF")); }

            var digVal = nfe.GetElementsByTagName("DigestValue", System.Security.Cryptography.Xml.SignedXml.XmlDsigNamespaceUrl).OfType<XmlNode>().FirstOrDefault()?.InnerText;
            var prot = $"<protNFe versao=\"4.00\"><infProt Id=\"ID{nProt ?? chave}\"><tpAmb>{tpAmb}</tpAmb><verAplic>{Versao}</verAplic><chNFe>{chave}</chNFe>"
                + $"<dhRecbto>{dhRecbto}</dhRecbto>" + (nProt != null ? $"<nProt>{nProt}</nProt><digVal>{digVal}</digVal>" : "")
                + $"<cStat>{cStat}</cStat><xMotivo>{xMotivo}</xMotivo></infProt></protNFe>";
            if (nProt != null)
            {
                var proc = new XmlDocument { PreserveWhitespace = true };
                proc.LoadXml($"<nfeProc xmlns=\"{Comum.NsNFe}\" versao=\"4.00\">{nfe.OuterXml}{prot}</nfeProc>");
                Comum.AdicionarNFe(proc);
                _reciboDaChave[chave] = recibo;
            }
            return prot;
        }

        /// <summary>
        /// enviNFe: a lot whose signatures do not hold is refused whole (297); a synchronous lot (indSinc 1)
        /// takes one NF-e and answers its protocol at once (104); an asynchronous one answers a receipt (103)
        /// and its protocols come by consReciNFe.
        /// </summary>
        [Mensagem("enviNFe")]
        public static string Autorizacao(Contexto c, XmlElement enviNFe, XmlElement header)
        {
            var notas = enviNFe.GetElementsByTagName("NFe", Comum.NsNFe).OfType<XmlElement>().ToList();
            var sinc = Comum.Valor(enviNFe, "indSinc") == "1";
            var primeira = notas.Select(n => n.GetElementsByTagName("infNFe", Comum.NsNFe)[0]).FirstOrDefault();
            var tpAmb = primeira == null ? "" : Comum.Valor(primeira, "tpAmb");
            var cUF = primeira == null ? "" : Comum.Valor(primeira, "cUF");
            var agora = Comum.Agora();
            string cStat, xMotivo;
            // An empty lot is the only schema failure this stub finds, while the real service
            // validates the whole lot against the XML schema.
            if (notas.Count == 0) { cStat = "225"; xMotivo = "Rejeição: Falha no Schema XML do lote de NFe"; }
            else if (sinc && notas.Count > 1) { cStat = "452"; xMotivo = "Rejeição: Solicitada resposta síncrona para Lote com mais de uma NF-e (indSinc=1)"; }
            else if (notas.Any(n => Comum.ConferirAssinatura(n) == null)) { cStat = "297"; xMotivo = "Rejeição: Assinatura difere do calculado"; }
            else
            {
                var recibo = cUF.PadLeft(2, '0') + "1" + (++_recibo + DateTime.Now.Ticks / 10000000 % 100000000).ToString("000000000000");
                // Each NF-e of an asynchronous lot is authorized here, before the receipt is
                // answered, where the real service processes the lot later.
                var protocolos = notas.Select(n => Autorizar(n, recibo, agora)).ToList();
                _lotes[recibo] = (tpAmb, cUF, agora, protocolos);
                if (sinc)
                    return Resultado(enviNFe, Retorno("retEnviNFe", tpAmb, "104", "Lote processado", cUF, agora, string.Concat(protocolos)));
                // tMed is 1 in every answer here, while the real service reports its average
                // processing time.
                return Resultado(enviNFe, Retorno("retEnviNFe", tpAmb, "103", "Lote recebido com sucesso", cUF, agora, $"<infRec><nRec>{recibo}</nRec><tMed>1</tMed></infRec>"));
            }
            return Resultado(enviNFe, Retorno("retEnviNFe", tpAmb, cStat, xMotivo, cUF, agora, ""));
        }

        private static string Retorno(string raiz, string tpAmb, string cStat, string xMotivo, string cUF, string dhRecbto, string resto, string antes = "") =>
            $"<{raiz} xmlns=\"{Comum.NsNFe}\" versao=\"4.00\"><tpAmb>{tpAmb}</tpAmb><verAplic>{Versao}</verAplic>{antes}<cStat>{cStat}</cStat>"
            + $"<xMotivo>{xMotivo}</xMotivo><cUF>{cUF}</cUF><dhRecbto>{dhRecbto}</dhRecbto>{resto}</{raiz}>";

        /// <summary>consReciNFe: the protocols of the lot of that receipt.</summary>
        [Mensagem("consReciNFe")]
        public static string ConsultaRecibo(Contexto c, XmlElement consReci, XmlElement header)
        {
            var recibo = Comum.Valor(consReci, "nRec");
            if (!_lotes.TryGetValue(recibo ?? "", out var lote))
                return Resultado(consReci, Retorno("retConsReciNFe", Comum.Valor(consReci, "tpAmb"), "106", "Lote não localizado", "", Comum.Agora(), "", $"<nRec>{recibo}</nRec>"));
            // Lots are processed when received, so a known receipt answers 104 here; the real
            // service can still answer 105 (lot in processing).
            return Resultado(consReci, Retorno("retConsReciNFe", lote.tpAmb, "104", "Lote processado", lote.cUF, lote.dhRecbto, string.Concat(lote.protocolos), $"<nRec>{recibo}</nRec>"));
        }

        private static bool Cancelada(string chave) =>
            Comum.Eventos.TryGetValue(chave, out var eventos) && eventos.Any(e => Comum.Valor(e, "tpEvento") == "110111");

        /// <summary>consSitNFe: the state of the NF-e of that key, with its protocol and events.</summary>
        [Mensagem("consSitNFe")]
        public static string ConsultaSituacao(Contexto c, XmlElement cons, XmlElement header)
        {
            var chave = Comum.Valor(cons, "chNFe") ?? "";
            var tpAmb = Comum.Valor(cons, "tpAmb");
            var cUF = chave.Length >= 2 ? chave.Substring(0, 2) : "";
            string cStat, xMotivo, resto = "";
            if (!ChaveValida(chave)) { cStat = "236"; xMotivo = "Rejeição: Chave de Acesso com dígito verificador inválido"; }
            else if (!Comum.Notas.TryGetValue(chave, out var nota)) { cStat = "217"; xMotivo = "Rejeição: NF-e não consta na base de dados da SEFAZ"; }
            else
            {
                var cancelada = Cancelada(chave);
                cStat = cancelada ? "101" : "100";
                xMotivo = cancelada ? "Cancelamento de NF-e homologado" : "Autorizado o uso da NF-e";
                resto = nota.GetElementsByTagName("protNFe", Comum.NsNFe)[0].OuterXml;
                if (Comum.Eventos.TryGetValue(chave, out var eventos))
                    resto += string.Concat(eventos.Select(e => e.DocumentElement.OuterXml));
            }
            return Resultado(cons, $"<retConsSitNFe xmlns=\"{Comum.NsNFe}\" versao=\"4.00\"><tpAmb>{tpAmb}</tpAmb><verAplic>{Versao}</verAplic>"
                + $"<cStat>{cStat}</cStat><xMotivo>{xMotivo}</xMotivo><cUF>{cUF}</cUF><dhRecbto>{Comum.Agora()}</dhRecbto><chNFe>{chave}</chNFe>{resto}</retConsSitNFe>");
        }

        /// <summary>
        /// The issuer's events: cancel (110111) and correction letter (110110). Each evento is checked
        /// (signature, key, NF-e held, author is the issuer, not cancelled, no repeated sequence, the
        /// cancel's protocol); an accepted one gets a protocol and is kept with the NF-e.
        /// </summary>
        [Mensagem("envEvento", Eventos = "110110 110111")]
        public static string RecepcaoEvento(Contexto c, XmlElement envEvento, XmlElement header)
        {
            var retornos = new StringBuilder();
            string tpAmb = "", cOrgao = "";
            foreach (var evento in envEvento.GetElementsByTagName("evento", Comum.NsNFe).OfType<XmlElement>().ToList())
            {
                tpAmb = Comum.Valor(evento, "tpAmb");
                cOrgao = Comum.Valor(evento, "cOrgao");
                var chave = Comum.Valor(evento, "chNFe") ?? "";
                var tpEvento = Comum.Valor(evento, "tpEvento");
                var nSeq = Numero(Comum.Valor(evento, "nSeqEvento"));
                var autor = Comum.Valor(evento, "CNPJ") ?? Comum.Valor(evento, "CPF");
                Comum.Eventos.TryGetValue(chave, out var anteriores);
                Comum.Notas.TryGetValue(chave, out var nota);

                string cStat, xMotivo, nProt = null;
                // No deadline for a cancel is checked in this stub, unlike the real service, which
                // refuses a cancel sent after the legal term.
                if (Comum.ConferirAssinatura(evento) == null) { cStat = "297"; xMotivo = "Rejeição: Assinatura difere do calculado"; }
                else if (!ChaveValida(chave)) { cStat = "236"; xMotivo = "Rejeição: Chave de Acesso com dígito verificador inválido"; }
                else if (nota == null) { cStat = "217"; xMotivo = "Rejeição: NF-e não consta na base de dados da SEFAZ"; }
                else if (autor != chave.Substring(6, 14)) { cStat = "574"; xMotivo = "Rejeição: O autor do evento diverge do emissor da NF-e"; }
                else if ((anteriores ?? new List<XmlDocument>()).Any(e => Comum.Valor(e, "tpEvento") == tpEvento && Numero(Comum.Valor(e, "nSeqEvento")) == nSeq))
                { cStat = "573"; xMotivo = "Rejeição: Duplicidade de evento"; }
                else if (Cancelada(chave)) { cStat = "218"; xMotivo = "Rejeição: NF-e já está cancelada na base de dados da SEFAZ"; }
                else if (tpEvento == "110111" && Comum.Valor(evento, "nProt") != Comum.Valor(nota, "nProt"))
                { cStat = "222"; xMotivo = "Rejeição: Protocolo de Autorização de Uso difere do cadastrado"; }
                else { cStat = "135"; xMotivo = "Evento registrado e vinculado a NF-e"; nProt = Comum.NovoProtocolo(cOrgao); }

                var retEvento = $"<retEvento versao=\"1.00\"><infEvento><tpAmb>{tpAmb}</tpAmb><verAplic>{Versao}</verAplic><cOrgao>{cOrgao}</cOrgao>"
                    + $"<cStat>{cStat}</cStat><xMotivo>{xMotivo}</xMotivo><chNFe>{chave}</chNFe><tpEvento>{tpEvento}</tpEvento>"
                    + $"<xEvento>{Comum.Escapar(Comum.Valor(evento, "descEvento"))}</xEvento><nSeqEvento>{nSeq}</nSeqEvento>{Comum.Destinatario(chave)}"
                    + $"<dhRegEvento>{Comum.Agora()}</dhRegEvento>" + (nProt != null ? $"<nProt>{nProt}</nProt>" : "") + "</infEvento></retEvento>";
                retornos.Append(retEvento);
                if (nProt != null)
                {
                    var proc = new XmlDocument { PreserveWhitespace = true };
                    proc.LoadXml($"<procEventoNFe xmlns=\"{Comum.NsNFe}\" versao=\"1.00\">{evento.OuterXml}{retEvento}</procEventoNFe>");
                    Comum.AdicionarEvento(proc);
                }
            }
            return Resultado(envEvento, $"<retEnvEvento xmlns=\"{Comum.NsNFe}\" versao=\"1.00\"><idLote>{Comum.Valor(envEvento, "idLote")}</idLote>"
                + $"<tpAmb>{tpAmb}</tpAmb><verAplic>{Versao}</verAplic><cOrgao>{cOrgao}</cOrgao><cStat>128</cStat><xMotivo>Lote de Evento Processado</xMotivo>"
                + retornos + "</retEnvEvento>");
        }

        /// <summary>
        /// inutNFe: signature, an Id made of the fields, a range of its own; a range that touches a number
        /// already voided or authorized is refused; an accepted one is kept (authorizing a voided number is
        /// refused later).
        /// </summary>
        [Mensagem("inutNFe")]
        public static string Inutilizacao(Contexto c, XmlElement inut, XmlElement header)
        {
            var inf = (XmlElement)inut.GetElementsByTagName("infInut", Comum.NsNFe)[0];
            string V(string nome) => Comum.Valor(inf, nome) ?? "";
            var cnpj = V("CNPJ");
            int mod = Numero(V("mod")), serie = Numero(V("serie"));
            long ini = Numero(V("nNFIni")), fin = Numero(V("nNFFin"));
            var id = "ID" + V("cUF") + V("ano") + cnpj + mod.ToString("00") + serie.ToString("000") + ini.ToString("000000000") + fin.ToString("000000000");
            var usadas = Comum.Notas.Keys.Where(k => k.Substring(6, 14) == cnpj && Numero(k.Substring(20, 2)) == mod && Numero(k.Substring(22, 3)) == serie)
                .Select(k => (long)Numero(k.Substring(25, 9)));
            string cStat, xMotivo, nProt = null;
            if (Comum.ConferirAssinatura(inut) == null) { cStat = "297"; xMotivo = "Rejeição: Assinatura difere do calculado"; }
            else if (inf.GetAttribute("Id") != id) { cStat = "226"; xMotivo = "Rejeição: Id do pedido de inutilização não corresponde aos seus campos"; }
            else if (ini <= 0 || fin < ini) { cStat = "224"; xMotivo = "Rejeição: A faixa inicial é maior que a faixa final"; }
            else if (_inutilizadas.Any(i => i.cnpj == cnpj && i.mod == mod && i.serie == serie && ini <= i.fin && fin >= i.ini))
            { cStat = "256"; xMotivo = "Rejeição: Uma NF-e da faixa já está inutilizada na Base de dados da SEFAZ"; }
            else if (usadas.Any(n => n >= ini && n <= fin)) { cStat = "241"; xMotivo = "Rejeição: Um número da faixa já foi utilizado"; }
            else
            {
                cStat = "102"; xMotivo = "Inutilização de número homologado"; nProt = Comum.NovoProtocolo(V("cUF"));
                _inutilizadas.Add((cnpj, mod, serie, ini, fin));
            }
            return Resultado(inut, $"<retInutNFe xmlns=\"{Comum.NsNFe}\" versao=\"4.00\"><infInut{(nProt != null ? $" Id=\"ID{nProt}\"" : "")}><tpAmb>{V("tpAmb")}</tpAmb><verAplic>{Versao}</verAplic>"
                + $"<cStat>{cStat}</cStat><xMotivo>{xMotivo}</xMotivo><cUF>{V("cUF")}</cUF><ano>{V("ano")}</ano><CNPJ>{cnpj}</CNPJ><mod>{V("mod")}</mod>"
                + $"<serie>{V("serie")}</serie><nNFIni>{V("nNFIni")}</nNFIni><nNFFin>{V("nNFFin")}</nNFFin><dhRecbto>{Comum.Agora()}</dhRecbto>"
                + (nProt != null ? $"<nProt>{nProt}</nProt>" : "") + "</infInut></retInutNFe>");
        }

        /// <summary>ConsCad: the taxpayers of that UF and IE or CNPJ among the issuers and recipients of the NF-e held.</summary>
        [Mensagem("ConsCad")]
        public static string ConsultaCadastro(Contexto c, XmlElement cons, XmlElement header)
        {
            string uf = Comum.Valor(cons, "UF"), ie = Comum.Valor(cons, "IE"), cnpj = Comum.Valor(cons, "CNPJ") ?? Comum.Valor(cons, "CPF");
            var achadas = new Dictionary<string, XmlElement>();
            // Taxpayers come only from the issuers and recipients of the NF-e held here, not from
            // the state's registry as in the real service, so a registered CNPJ that is in no held
            // NF-e gives 259.
            foreach (var nota in Comum.Notas.Values)
                foreach (var parte in new[] { "emit", "dest" }.Select(n => nota.GetElementsByTagName(n, Comum.NsNFe)[0] as XmlElement).Where(p => p != null))
                {
                    var doc = Comum.Valor(parte, "CNPJ") ?? Comum.Valor(parte, "CPF");
                    if (Comum.Valor(parte, "UF") == uf && (ie != null ? Comum.Valor(parte, "IE") == ie : doc == cnpj))
                        achadas[doc + "/" + Comum.Valor(parte, "IE")] = parte;
                }
            var cad = new StringBuilder();
            foreach (var p in achadas.Values)
            {
                string V(string nome) => Comum.Escapar(Comum.Valor(p, nome));
                // cSit, indCredNFe and indCredCTe take the same fixed values for every match,
                // where the real service reports each taxpayer's own registration data.
                cad.Append($"<infCad><IE>{V("IE")}</IE>" + (Comum.Valor(p, "CNPJ") != null ? $"<CNPJ>{V("CNPJ")}</CNPJ>" : $"<CPF>{V("CPF")}</CPF>")
                    + $"<UF>{uf}</UF><cSit>1</cSit><indCredNFe>1</indCredNFe><indCredCTe>4</indCredCTe><xNome>{V("xNome")}</xNome>"
                    + $"<ender><xLgr>{V("xLgr")}</xLgr><nro>{V("nro")}</nro><xBairro>{V("xBairro")}</xBairro><cMun>{V("cMun")}</cMun><xMun>{V("xMun")}</xMun><CEP>{V("CEP")}</CEP></ender></infCad>");
            }
            string cStat = achadas.Count == 0 ? "259" : achadas.Count == 1 ? "111" : "112";
            string xMotivo = achadas.Count == 0 ? "Rejeição: CNPJ da consulta não cadastrado como contribuinte na UF"
                : achadas.Count == 1 ? "Consulta cadastro com uma ocorrência" : "Consulta cadastro com mais de uma ocorrência";
            // cUF comes from a held NF-e whose issuer is in that UF, so it is empty when there is
            // none; the real service answers with the queried UF's code.
            var cUF = Comum.Notas.Values.Select(n => n.GetElementsByTagName("enderEmit", Comum.NsNFe)[0] as XmlElement)
                .Where(e => e != null && Comum.Valor(e, "UF") == uf).Select(e => Comum.Valor(e.ParentNode.ParentNode, "cUF")).FirstOrDefault();
            return Resultado(cons, $"<retConsCad xmlns=\"{Comum.NsNFe}\" versao=\"2.00\"><infCons><verAplic>{Versao}</verAplic><cStat>{cStat}</cStat><xMotivo>{xMotivo}</xMotivo>"
                + $"<UF>{uf}</UF>" + (ie != null ? $"<IE>{ie}</IE>" : $"<CNPJ>{cnpj}</CNPJ>") + $"<dhCons>{Comum.Agora()}</dhCons><cUF>{cUF}</cUF>{cad}</infCons></retConsCad>");
        }
    }
}
