// Stand-in for the SEFAZ MDF-e 3.00 web services (not the real ones): MDFeRecepcao (lot → receipt),
// MDFeRetRecepcao (receipt → protocol), MDFeRecepcaoEvento (cancel, close, include driver),
// MDFeConsNaoEnc (open MDF-e of a CNPJ) and MDFeStatusServico. All come as mdfeDadosMsg (SOAP 1.2);
// answers are computed from the request (signature, access key, the MDF-e's state) and what was kept.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;

namespace Servidores.Sefaz
{
    public static class MDFe
    {
        public const string NsMDFe = "http://www.portalfiscal.inf.br/mdfe";
        /// <summary>
        /// Fixed in this stub; the real service answers with the version of its own application.
        /// </summary>
        private const string VerAplic = "SVRS-MDFe-Substituto";

        /// <summary>An MDF-e the stand-in authorized, with its state and the events registered on it.</summary>
        public class Manifesto
        {
            public string Chave, CNPJ, TpAmb, Protocolo, Situacao = "autorizado";
            public XmlElement Xml;
            public readonly List<XmlElement> Eventos = new List<XmlElement>();
        }

        public static readonly Dictionary<string, Manifesto> Manifestos = new Dictionary<string, Manifesto>();
        /// <summary>The protMDFe of each lot, by receipt number.</summary>
        private static readonly Dictionary<string, (string tpAmb, string cUF, List<string> protocolos)> _recibos = new Dictionary<string, (string, string, List<string>)>();
        private static long _recibo = DateTime.Now.Ticks / 10000000 % 1000000000;

        private static string V(XmlNode no, string nome)
        {
            var nos = ((XmlElement)no).GetElementsByTagName(nome, NsMDFe);
            return nos.Count > 0 ? nos[0].InnerText : null;
        }

        private static string CUF(XmlElement header) =>
            header?.GetElementsByTagName("cUF").Cast<XmlNode>().FirstOrDefault()?.InnerText ?? "";

        /// <summary>The SOAP 1.2 bare result element of the service the message came to.</summary>
        private static string Resultado(XmlElement mensagem, string operacao, string conteudo) =>
            $"<{operacao}Result xmlns=\"{mensagem.ParentNode.NamespaceURI}\">{conteudo}</{operacao}Result>";

        /// <summary>MDF-e services send their message inside mdfeDadosMsg; Comum dispatches it by its root.</summary>
        [Operacao("SEFAZ", "mdfeDadosMsg")]
        public static string DadosMsg(Contexto c, XmlElement operacao, XmlElement header) => Comum.DadosMsg(c, operacao, header);

        /// <summary>The check digit of a 43-digit key: modulo 11 with weights 2 to 9 from the right.</summary>
        public static int DigitoChave(string chave43)
        {
            int soma = 0, peso = 2;
            for (int i = chave43.Length - 1; i >= 0; i--)
            {
                soma += (chave43[i] - '0') * peso;
                peso = peso == 9 ? 2 : peso + 1;
            }
            int resto = soma % 11;
            return resto < 2 ? 0 : 11 - resto;
        }

        /// <summary>An MDF-e protocol: as Comum's, with type 9 (MDF-e) in front and the key's state.</summary>
        private static string Protocolo(string chave) => "9" + Comum.NovoProtocolo(chave.Substring(0, 2)).Substring(1);

        [Mensagem("enviMDFe")]
        public static string RecepcaoLote(Contexto c, XmlElement envi, XmlElement header)
        {
            var cUF = CUF(header);
            var manifestos = envi.GetElementsByTagName("MDFe", NsMDFe).Cast<XmlElement>().ToList();
            var tpAmb = manifestos.Select(m => V(m, "tpAmb")).FirstOrDefault() ?? "";
            var ret = new StringBuilder($"<retEnviMDFe xmlns=\"{NsMDFe}\" versao=\"3.00\"><tpAmb>{tpAmb}</tpAmb><cUF>{cUF}</cUF><verAplic>{VerAplic}</verAplic>");
            // Only the presence of MDFe elements and of idLote is checked; the real service
            // validates the whole lot against the schema.
            if (manifestos.Count == 0 || V(envi, "idLote") == null)
                ret.Append("<cStat>225</cStat><xMotivo>Rejeição: Falha no Schema XML do lote de MDF-e</xMotivo>");
            else
            {
                var nRec = cUF.PadLeft(2, '0') + "1" + (++_recibo).ToString("000000000000");
                // Each MDF-e is judged and kept at once, when the lot arrives, so consReciMDFe
                // here never answers 105 (lot in processing), which the real asynchronous service
                // can.
                _recibos[nRec] = (tpAmb, cUF, manifestos.Select(Autorizar).ToList());
                ret.Append($"<cStat>103</cStat><xMotivo>Lote recebido com sucesso</xMotivo><infRec><nRec>{nRec}</nRec><dhRecbto>{Comum.Agora()}</dhRecbto><tMed>1</tMed></infRec>");
            }
            return Resultado(envi, "mdfeRecepcaoLote", ret.Append("</retEnviMDFe>").ToString());
        }

        /// <summary>Checks one MDF-e of a lot and keeps it when authorized; gives its protMDFe.</summary>
        private static string Autorizar(XmlElement mdfe)
        {
            var inf = (XmlElement)mdfe.GetElementsByTagName("infMDFe", NsMDFe)[0];
            var id = inf?.GetAttribute("Id") ?? "";
            var chave = id.StartsWith("MDFe") ? id.Substring(4) : id;
            var emit = (XmlElement)mdfe.GetElementsByTagName("emit", NsMDFe)[0];
            var cnpj = emit == null ? null : V(emit, "CNPJ");
            string cStat, motivo, nProt = null;
            if (chave.Length != 44 || !chave.All(char.IsDigit) || DigitoChave(chave.Substring(0, 43)) != chave[43] - '0')
                (cStat, motivo) = ("253", "Rejeição: Digito Verificador da chave de acesso composta inválida");
            else if (chave.Substring(6, 14) != cnpj)
                (cStat, motivo) = ("540", "Rejeição: CNPJ do emitente difere do CNPJ da chave de acesso");
            else if (Comum.ConferirAssinatura(mdfe) == null)
                (cStat, motivo) = ("297", "Rejeição: Assinatura difere do calculado");
            else if (Manifestos.TryGetValue(chave, out var existente))
                (cStat, motivo, nProt) = ("204", "Rejeição: Duplicidade de MDF-e [nProt:" + existente.Protocolo + "]", null);
            else
            {
                nProt = Protocolo(chave);
                Manifestos[chave] = new Manifesto { Chave = chave, CNPJ = cnpj, TpAmb = V(mdfe, "tpAmb"), Protocolo = nProt, Xml = mdfe };
                (cStat, motivo) = ("100", "Autorizado o uso do MDF-e");
            }
            var digVal = mdfe.GetElementsByTagName("DigestValue", "http://www.w3.org/2000/09/xmldsig#").Cast<XmlNode>().FirstOrDefault()?.InnerText;
            var prot = new StringBuilder($"<protMDFe versao=\"3.00\"><infProt Id=\"MDFe{nProt ?? chave}\"><tpAmb>{V(mdfe, "tpAmb")}</tpAmb><verAplic>{VerAplic}</verAplic>");
            prot.Append($"<chMDFe>{chave}</chMDFe><dhRecbto>{Comum.Agora()}</dhRecbto>");
            if (nProt != null) prot.Append($"<nProt>{nProt}</nProt><digVal>{digVal}</digVal>");
            return prot.Append($"<cStat>{cStat}</cStat><xMotivo>{motivo}</xMotivo></infProt></protMDFe>").ToString();
        }

        [Mensagem("consReciMDFe")]
        public static string RetRecepcao(Contexto c, XmlElement cons, XmlElement header)
        {
            var nRec = V(cons, "nRec") ?? "";
            var ret = new StringBuilder($"<retConsReciMDFe xmlns=\"{NsMDFe}\" versao=\"3.00\"><tpAmb>{V(cons, "tpAmb")}</tpAmb><verAplic>{VerAplic}</verAplic><nRec>{nRec}</nRec>");
            if (_recibos.TryGetValue(nRec, out var lote) && lote.tpAmb == V(cons, "tpAmb"))
                ret.Append($"<cStat>104</cStat><xMotivo>Lote processado</xMotivo><cUF>{lote.cUF}</cUF>").Append(string.Concat(lote.protocolos));
            else
                ret.Append($"<cStat>106</cStat><xMotivo>Lote não localizado</xMotivo><cUF>{CUF(header)}</cUF>");
            return Resultado(cons, "mdfeRetRecepcao", ret.Append("</retConsReciMDFe>").ToString());
        }

        private static readonly Dictionary<string, string> _eventos = new Dictionary<string, string>
        {
            { "110111", "Cancelamento" }, { "110112", "Encerramento" }, { "110114", "Inclusao Condutor" }
        };

        [Mensagem("eventoMDFe")]
        public static string RecepcaoEvento(Contexto c, XmlElement evento, XmlElement header)
        {
            var inf = (XmlElement)evento.GetElementsByTagName("infEvento", NsMDFe)[0];
            string chave = V(inf, "chMDFe"), tpEvento = V(inf, "tpEvento"), nSeq = V(inf, "nSeqEvento"), nProt = null;
            Manifestos.TryGetValue(chave ?? "", out var m);
            string cStat, motivo;
            // As with NF-e events, only the signature against its embedded certificate is checked,
            // not that certificate's validity or holder as the real service does.
            if (Comum.ConferirAssinatura(evento) == null)
                (cStat, motivo) = ("297", "Rejeição: Assinatura difere do calculado");
            else if (!_eventos.ContainsKey(tpEvento ?? ""))
                (cStat, motivo) = ("491", "Rejeição: Tipo de evento inválido");
            else if (m == null)
                (cStat, motivo) = ("217", "Rejeição: MDF-e não consta na base de dados da SEFAZ");
            else if (V(inf, "CNPJ") != m.CNPJ)
                (cStat, motivo) = ("574", "Rejeição: O autor do evento diverge do emitente do MDF-e");
            else if (m.Situacao == "cancelado")
                (cStat, motivo) = ("218", "Rejeição: MDF-e já está cancelado na base de dados da SEFAZ");
            else if (m.Situacao == "encerrado")
                (cStat, motivo) = ("609", "Rejeição: MDF-e já está encerrado na base de dados da SEFAZ");
            else if (tpEvento != "110114" && V(inf, "nProt") != m.Protocolo)
                (cStat, motivo) = ("222", "Rejeição: Protocolo de Autorização de Uso difere do cadastrado");
            else if (m.Eventos.Any(e => V(e, "tpEvento") == tpEvento && V(e, "nSeqEvento") == nSeq))
                (cStat, motivo) = ("631", "Rejeição: Duplicidade de evento");
            else
            {
                nProt = Protocolo(chave);
                m.Eventos.Add(evento);
                if (tpEvento == "110111") m.Situacao = "cancelado";
                if (tpEvento == "110112") m.Situacao = "encerrado";
                (cStat, motivo) = ("135", "Evento registrado e vinculado a MDF-e");
            }
            var ret = new StringBuilder($"<retEventoMDFe xmlns=\"{NsMDFe}\" versao=\"3.00\"><infEvento Id=\"ID{nProt ?? "999999999999999"}\"><tpAmb>{V(inf, "tpAmb")}</tpAmb><verAplic>{VerAplic}</verAplic>");
            ret.Append($"<cOrgao>{V(inf, "cOrgao")}</cOrgao><cStat>{cStat}</cStat><xMotivo>{motivo}</xMotivo>");
            if (nProt != null)
                ret.Append($"<chMDFe>{chave}</chMDFe><tpEvento>{tpEvento}</tpEvento><xEvento>{_eventos[tpEvento]}</xEvento><nSeqEvento>{nSeq}</nSeqEvento><dhRegEvento>{Comum.Agora()}</dhRegEvento><nProt>{nProt}</nProt>");
            return Resultado(evento, "mdfeRecepcaoEvento", ret.Append("</infEvento></retEventoMDFe>").ToString());
        }

        [Mensagem("consMDFeNaoEnc")]
        public static string ConsNaoEnc(Contexto c, XmlElement cons, XmlElement header)
        {
            var abertos = Manifestos.Values.Where(m => m.CNPJ == V(cons, "CNPJ") && m.TpAmb == V(cons, "tpAmb") && m.Situacao == "autorizado").ToList();
            var ret = new StringBuilder($"<retConsMDFeNaoEnc xmlns=\"{NsMDFe}\" versao=\"3.00\"><tpAmb>{V(cons, "tpAmb")}</tpAmb><verAplic>{VerAplic}</verAplic>");
            ret.Append(abertos.Count > 0 ? "<cStat>111</cStat><xMotivo>Consulta não encerrados localizou MDF-e nessa situação</xMotivo>"
                                         : "<cStat>112</cStat><xMotivo>Consulta não encerrados não localizou MDF-e nessa situação</xMotivo>");
            ret.Append($"<cUF>{CUF(header)}</cUF>");
            foreach (var m in abertos) ret.Append($"<infMDFe><chMDFe>{m.Chave}</chMDFe><nProt>{m.Protocolo}</nProt></infMDFe>");
            return Resultado(cons, "mdfeConsNaoEnc", ret.Append("</retConsMDFeNaoEnc>").ToString());
        }

        [Mensagem("consStatServMDFe")]
        public static string StatusServico(Contexto c, XmlElement cons, XmlElement header)
        {
            // Any request with xServ STATUS gets 107 and tMed 1; the real service can also answer
            // that it is paralyzed, and reports its measured mean time.
            var ret = $"<retConsStatServMDFe xmlns=\"{NsMDFe}\" versao=\"3.00\"><tpAmb>{V(cons, "tpAmb")}</tpAmb><verAplic>{VerAplic}</verAplic>" +
                      (V(cons, "xServ") == "STATUS" ? "<cStat>107</cStat><xMotivo>Serviço em Operação</xMotivo>" : "<cStat>225</cStat><xMotivo>Rejeição: Falha no Schema XML</xMotivo>") +
                      $"<cUF>{CUF(header)}</cUF><dhRecbto>{Comum.Agora()}</dhRecbto><tMed>1</tMed></retConsStatServMDFe>";
            return Resultado(cons, "mdfeStatusServicoMDF", ret);
        }
    }
}
