using System.Xml;
using WebServiceNFe.Dominio.Enum;

namespace WebServiceNFe.Dominio
{
    /// <summary>
    /// Um documento da distribuição DF-e (resumo, NF-e processada ou evento) e os dados gravados
    /// em ManifestoNFe e ManifestoNFe_NSU.
    /// </summary>
    public class NotaFiscalEletronica
    {
        public string Chave { get; set; }
        public long NSU { get; set; }
        public ETipoEvento UltimoEventoCodigo { get; set; }
        public string XML { get; set; }
        public string Schema { get; set; }
        public string Cnpj { get; set; }
        public string Nome { get; set; }
        public string Ie { get; set; }
        public string Emitida { get; set; }
        public string ValorNF { get; set; }
        public string Protocolo { get; set; }

        public void AdicionarSchema(string schema)
        {
            Schema = schema;
        }

        /// <summary>
        /// Guarda o XML e a chave (chNFe, presente no resumo, no protocolo da NF-e e nos eventos).
        /// </summary>
        public void CarregarChaveDoXML(XmlDocument xml)
        {
            XML = xml.OuterXml;
            Chave = Valor(xml, "chNFe") ?? Chave;
        }

        /// <summary>
        /// Dados do emitente do resumo (resNFe) ou da NF-e processada (nfeProc): o primeiro CNPJ,
        /// xNome e IE do documento são os do emitente. dhEmi vai no formato do banco.
        /// </summary>
        public void CarregarDadosDoXML(XmlDocument xml)
        {
            CarregarChaveDoXML(xml);
            Cnpj = Valor(xml, "CNPJ") ?? Valor(xml, "CPF");
            Nome = Valor(xml, "xNome");
            Ie = Valor(xml, "IE");
            var dhEmi = Valor(xml, "dhEmi");
            Emitida = dhEmi != null && dhEmi.Length >= 19 ? dhEmi.Substring(0, 19).Replace('T', ' ') : dhEmi;
            ValorNF = Valor(xml, "vNF");
            Protocolo = Valor(xml, "nProt");
        }

        /// <summary>
        /// tpEvento do procEventoNFe para o tipo de evento do destinatário; outros eventos não
        /// mudam o código.
        /// </summary>
        public void CarregarCodigoDeEvento(XmlDocument xml)
        {
            switch (Valor(xml, "tpEvento"))
            {
                case "210200": UltimoEventoCodigo = ETipoEvento.ConfirmacaoDeOperacaoPeloDestinatario; break;
                case "210210": UltimoEventoCodigo = ETipoEvento.CienciaDaOperacaoPeloDestinatario; break;
                case "210220": UltimoEventoCodigo = ETipoEvento.DesconhecimentoDaOpracaoPeloDestinatario; break;
                case "210240": UltimoEventoCodigo = ETipoEvento.OperacaoNaoRealizada; break;
            }
        }

        /// <summary>
        /// Situação da manifestação que o resumo informa (cSitConf: 1 confirmada, 2 desconhecida,
        /// 3 não realizada, 4 ciência); sem ela o código fica como está.
        /// </summary>
        public void CarregarCodigoDeSituacao(XmlDocument xml)
        {
            switch (Valor(xml, "cSitConf"))
            {
                case "1": UltimoEventoCodigo = ETipoEvento.ConfirmacaoDeOperacaoPeloDestinatario; break;
                case "2": UltimoEventoCodigo = ETipoEvento.DesconhecimentoDaOpracaoPeloDestinatario; break;
                case "3": UltimoEventoCodigo = ETipoEvento.OperacaoNaoRealizada; break;
                case "4": UltimoEventoCodigo = ETipoEvento.CienciaDaOperacaoPeloDestinatario; break;
            }
        }

        private static string Valor(XmlDocument xml, string elemento)
        {
            var nos = xml.GetElementsByTagName(elemento);
            return nos.Count > 0 ? nos[0].InnerText : null;
        }
    }
}
