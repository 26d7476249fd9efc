// Stand-in for the SEFAZ national environment (not the real one): NFeDistribuicaoDFe (distDFeInt by
// ultNSU, by NSU and by key, answered from the documents of Comum with zipped docZip) and
// NFeRecepcaoEvento4 for the recipient's events (signature and state checked, 135 or a rejection).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;

namespace Servidores.Sefaz
{
    public static class Distribuicao
    {
        private const string NsDist = "http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe";
        private const string NsEvento = "http://www.portalfiscal.inf.br/nfe/wsdl/NFeRecepcaoEvento4";
        /// <summary>
        /// A fixed verAplic in this stub; the real service reports the version of its own
        /// application.
        /// </summary>
        private const string Versao = "SVRS-Substituto";

        /// <summary>After an answer that reached the last NSU, the same party waits this long (rule of the service).</summary>
        public static readonly TimeSpan Espera = TimeSpan.FromHours(1);
        private static readonly Dictionary<string, (DateTime quando, long maxNSU)> _emDia = new Dictionary<string, (DateTime, long)>();

        private static readonly string[] ManifestacoesFinais = { "210200", "210220", "210240" };

        [Operacao("SEFAZ", "nfeDistDFeInteresse")]
        public static string DistDFeInteresse(Contexto c, XmlElement operacao, XmlElement header)
        {
            // Unlike the real service, this stub does not validate the request against the
            // distDFeInt schema before reading it, so a malformed request gets no schema rejection
            // status.
            var pedido = (XmlElement)operacao.GetElementsByTagName("distDFeInt", Comum.NsNFe)[0];
            var interessado = Comum.Valor(pedido, "CNPJ") ?? Comum.Valor(pedido, "CPF");
            var seus = Comum.Documentos.Where(d => d.Interessado == interessado).OrderBy(d => d.NSU).ToList();
            long maxNSU = seus.Select(d => d.NSU).DefaultIfEmpty(0).Max();
            var lote = new List<Documento>();
            long ultNSU = maxNSU;
            string cStat;

            if (Comum.Valor(pedido, "ultNSU") is string textoUlt)
            {
                long ult = long.Parse(textoUlt);
                if (_emDia.TryGetValue(interessado, out var dia) && DateTime.Now - dia.quando < Espera && dia.maxNSU == maxNSU)
                {
                    cStat = "656";
                    ultNSU = ult;
                }
                else
                {
                    lote = seus.Where(d => d.NSU > ult).Take(50).ToList();
                    if (lote.Count > 0) ultNSU = lote.Last().NSU;
                    if (ultNSU == maxNSU) _emDia[interessado] = (DateTime.Now, maxNSU);
                    cStat = lote.Count > 0 ? "138" : "137";
                }
            }
            else if (Comum.Valor(pedido, "NSU") is string textoNSU)
            {
                long nsu = long.Parse(textoNSU);
                lote = seus.Where(d => d.NSU == nsu).ToList();
                cStat = lote.Count > 0 ? "138" : "137";
            }
            else
            {
                var chave = Comum.Valor(pedido, "chNFe");
                var cancelada = Comum.Eventos.TryGetValue(chave, out var eventos) && eventos.Any(e => Comum.Valor(e, "tpEvento") == "110111");
                var daChave = seus.Where(d => d.Chave == chave).ToList();
                var documento = daChave.LastOrDefault(d => d.Schema.StartsWith("procNFe")) ?? daChave.LastOrDefault(d => d.Schema.StartsWith("resNFe"));
                if (cancelada) cStat = "653";
                else if (documento == null) cStat = "137";
                else { cStat = "138"; lote.Add(documento); }
            }

            var motivo = new Dictionary<string, string>
            {
                { "137", "Nenhum documento localizado" }, { "138", "Documento localizado" },
                { "653", "Rejeição: NF-e Cancelada, arquivo indisponível para download" },
                { "656", "Rejeição: Consumo Indevido (Deverá ser aguardado 1 hora para efetuar nova solicitação caso não existam mais documentos a serem pesquisados. Tente após 1 hora)" }
            };
            var ret = new StringBuilder($"<nfeDistDFeInteresseResponse xmlns=\"{NsDist}\"><nfeDistDFeInteresseResult>");
            ret.Append($"<retDistDFeInt xmlns=\"{Comum.NsNFe}\" versao=\"1.01\"><tpAmb>{Comum.Valor(pedido, "tpAmb")}</tpAmb><verAplic>{Versao}</verAplic>");
            ret.Append($"<cStat>{cStat}</cStat><xMotivo>{motivo[cStat]}</xMotivo><dhResp>{Comum.Agora()}</dhResp>");
            ret.Append($"<ultNSU>{ultNSU:000000000000000}</ultNSU><maxNSU>{maxNSU:000000000000000}</maxNSU>");
            if (lote.Count > 0)
                ret.Append("<loteDistDFeInt>" + string.Concat(lote.Select(d => d.DocZip())) + "</loteDistDFeInt>");
            ret.Append("</retDistDFeInt></nfeDistDFeInteresseResult></nfeDistDFeInteresseResponse>");
            return ret.ToString();
        }

        /// <summary>
        /// Recipient's events (ciência 210210, confirmação 210200, desconhecimento 210220, não realizada
        /// 210240): each evento is checked (signature, known NF-e, duplicate, ciência after a final
        /// manifestation); an accepted one gets a protocol, is kept and distributed, and a ciência or
        /// confirmação makes the full NF-e available to its author.
        /// </summary>
        [Mensagem("envEvento")]
        public static string RecepcaoEvento(Contexto c, XmlElement envEvento, XmlElement header)
        {
            var retornos = new StringBuilder();
            string tpAmb = "1";
            foreach (var evento in envEvento.GetElementsByTagName("evento", Comum.NsNFe).OfType<XmlElement>().ToList())
            {
                tpAmb = Comum.Valor(evento, "tpAmb");
                var chave = Comum.Valor(evento, "chNFe");
                var tpEvento = Comum.Valor(evento, "tpEvento");
                var autor = Comum.Valor(evento, "CNPJ") ?? Comum.Valor(evento, "CPF");
                Comum.Eventos.TryGetValue(chave ?? "", out var anteriores);
                var doAutor = (anteriores ?? new List<XmlDocument>()).Where(e => (Comum.Valor(e, "CNPJ") ?? Comum.Valor(e, "CPF")) == autor).Select(e => Comum.Valor(e, "tpEvento")).ToList();

                string cStat, xMotivo, nProt = null;
                // Only the signature against the certificate in KeyInfo is checked here; the real
                // service also validates that certificate and its holder, and this stub never
                // rejects on those grounds.
                if (Comum.ConferirAssinatura(evento) == null) { cStat = "297"; xMotivo = "Rejeição: Assinatura difere do calculado"; }
                else if (!Comum.Notas.ContainsKey(chave)) { cStat = "217"; xMotivo = "Rejeição: NF-e não consta na base de dados da SEFAZ"; }
                else if (doAutor.Contains(tpEvento)) { cStat = "573"; xMotivo = "Rejeição: Duplicidade de evento"; }
                else if (tpEvento == "210210" && doAutor.Any(ManifestacoesFinais.Contains)) { cStat = "655"; xMotivo = "Rejeição: Evento de Ciência da Operação informado após a manifestação final do destinatário"; }
                else { cStat = "135"; xMotivo = "Evento registrado e vinculado a NF-e"; nProt = Comum.NovoProtocolo("91"); }

                var retEvento = $"<retEvento versao=\"1.00\"><infEvento><tpAmb>{tpAmb}</tpAmb><verAplic>{Versao}</verAplic><cOrgao>91</cOrgao>"
                    + $"<cStat>{cStat}</cStat><xMotivo>{xMotivo}</xMotivo><chNFe>{chave}</chNFe><tpEvento>{tpEvento}</tpEvento>"
                    + $"<xEvento>{Comum.Escapar(Comum.Valor(evento, "descEvento"))}</xEvento><nSeqEvento>{Comum.Valor(evento, "nSeqEvento")}</nSeqEvento>{Comum.Destinatario(chave)}"
                    + $"<dhRegEvento>{Comum.Agora()}</dhRegEvento>" + (nProt != null ? $"<nProt>{nProt}</nProt>" : "") + "</infEvento></retEvento>";
                retornos.Append(retEvento);

                if (cStat == "135")
                {
                    var proc = new XmlDocument();
                    proc.LoadXml($"<procEventoNFe xmlns=\"{Comum.NsNFe}\" versao=\"1.00\">{evento.OuterXml}{retEvento}</procEventoNFe>");
                    Comum.AdicionarEvento(proc);
                    if ((tpEvento == "210210" || tpEvento == "210200") && !Comum.Documentos.Any(d => d.Interessado == autor && d.Chave == chave && d.Schema.StartsWith("procNFe")))
                        Comum.Distribuir(autor, chave, "procNFe_v4.00.xsd", Comum.Notas[chave].OuterXml);
                }
            }
            return $"<nfeRecepcaoEventoNFResult xmlns=\"{NsEvento}\"><retEnvEvento xmlns=\"{Comum.NsNFe}\" versao=\"1.00\"><idLote>{Comum.Valor(envEvento, "idLote")}</idLote>"
                + $"<tpAmb>{tpAmb}</tpAmb><verAplic>{Versao}</verAplic><cOrgao>91</cOrgao><cStat>128</cStat><xMotivo>Lote de Evento Processado</xMotivo>"
                + retornos + "</retEnvEvento></nfeRecepcaoEventoNFResult>";
        }
    }
}
