// Stand-in for the state's PAF-ECF "Bloco X" web service (BlocoX.asmx; not the real service), on the
// SEFAZ port: receives the signed Redução Z and Estoque files (SOAP 1.1, the XML in pXml), checks the
// signature and the message, issues a receipt, keeps every file it got and answers the consult, cancel,
// reprocess and pending-items queries from what it keeps. The pending items are the files processed with
// error; it does not know which PAF-ECF belongs to which developer, so the developer query lists every
// establishment it has received files from.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;
using System.Xml.Linq;

namespace Servidores.Sefaz
{
    public static class BlocoX
    {
        private const string Ns = "http://webservices.sef.sc.gov.br/wsDfeSiv/";

        private class Arquivo
        {
            public string Recibo, Tipo, Ie, Ecf, Referencia, Assinante, NomeEmpresarial, Xml, Mensagem;
            public int Situacao;
        }

        /// <summary>
        /// Every file the service receives is kept only in this in-process list, so it starts empty
        /// and loses everything when the process stops, unlike the real service, which keeps the
        /// files it receives.
        /// </summary>
        private static readonly List<Arquivo> _arquivos = new List<Arquivo>();

        private class Recusa : Exception { public Recusa(string mensagem) : base(mensagem) { } }

        private static readonly string[] _descricoes = { "Aguardando processamento", "Processado", "Processado com erro", "Cancelado" };

        private static XElement Resposta(string recibo, int situacao, string mensagem) =>
            new XElement("Resposta", new XAttribute("Versao", "1.0"),
                new XElement("Recibo", recibo ?? ""),
                new XElement("SituacaoProcessamentoCodigo", situacao),
                new XElement("SituacaoProcessamentoDescricao", _descricoes[situacao]),
                new XElement("Mensagem", mensagem ?? ""));

        /// <summary>Wraps the answer as the operation's Result (XML text), as the service returns it.</summary>
        private static string Resultado(XmlElement operacao, XElement resposta) =>
            $"<{operacao.LocalName}Response xmlns=\"{Ns}\"><{operacao.LocalName}Result>{Comum.Escapar(resposta.ToString(SaveOptions.DisableFormatting))}</{operacao.LocalName}Result></{operacao.LocalName}Response>";

        /// <summary>Reads pXml, requires the root element named and a valid signature over the whole document.</summary>
        private static XmlDocument Ler(XmlElement operacao, out X509Certificate2 certificado, params string[] raizes)
        {
            var pXml = operacao.ChildNodes.OfType<XmlElement>().FirstOrDefault(e => e.LocalName == "pXml");
            var doc = new XmlDocument { PreserveWhitespace = true };
            try { doc.LoadXml(pXml?.InnerText ?? ""); }
            catch (XmlException ex) { throw new Recusa("XML mal formado: " + ex.Message); }
            if (!raizes.Contains(doc.DocumentElement.LocalName))
                throw new Recusa("Mensagem " + doc.DocumentElement.LocalName + " não aceita por esta operação.");
            var assinatura = doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl);
            if (assinatura.Count != 1 || assinatura[0].ParentNode != doc.DocumentElement)
                throw new Recusa("Arquivo sem a assinatura digital do elemento " + doc.DocumentElement.LocalName + ".");
            var assinado = new SignedXml(doc);
            assinado.LoadXml((XmlElement)assinatura[0]);
            if (assinado.SignedInfo.References.OfType<Reference>().Any(r => r.Uri != ""))
                throw new Recusa("A assinatura deve referenciar o documento inteiro.");
            certificado = assinado.KeyInfo.OfType<KeyInfoX509Data>().SelectMany(d => d.Certificates.Cast<X509Certificate2>()).FirstOrDefault();
            if (certificado == null || !assinado.CheckSignature(certificado, true))
                throw new Recusa("Assinatura digital inválida.");
            if (DateTime.Now < certificado.NotBefore || DateTime.Now > certificado.NotAfter)
                throw new Recusa("Certificado digital fora da validade.");
            return doc;
        }

        private static string Valor(XmlNode no, string caminho) => no.SelectSingleNode(caminho)?.InnerText?.Trim() ?? "";

        private static bool Decimal(string valor) => decimal.TryParse(valor, NumberStyles.Number, new CultureInfo("pt-BR"), out _);

        /// <summary>The checks of a Redução Z or Estoque file; null when it is in order.</summary>
        private static string Erro(Arquivo arquivo, XmlDocument doc)
        {
            var mensagem = doc.DocumentElement.SelectSingleNode("Mensagem");
            if (mensagem == null) return "Elemento Mensagem não informado.";
            if (arquivo.Ie.Length < 8 || arquivo.Ie.Length > 14 || !arquivo.Ie.All(char.IsDigit))
                return "Inscrição estadual inválida: '" + arquivo.Ie + "'.";
            if (Valor(mensagem, "PafEcf/NumeroCredenciamento") == "")
                return "Número de credenciamento do PAF-ECF não informado.";
            if (arquivo.Tipo == "ReducaoZ")
            {
                var dados = mensagem.SelectSingleNode("Ecf/DadosReducaoZ");
                if (arquivo.Ecf == "") return "Número de fabricação do ECF não informado.";
                if (dados == null || !DateTime.TryParse(Valor(dados, "DataReferencia"), out _)) return "Data de referência da Redução Z inválida.";
                if (!int.TryParse(Valor(dados, "CRZ"), out _)) return "CRZ inválido.";
                foreach (var campo in new[] { "VendaBrutaDiaria", "GT" })
                    if (!Decimal(Valor(dados, campo))) return campo + " inválido: '" + Valor(dados, campo) + "'.";
            }
            else
            {
                if (!DateTime.TryParse(arquivo.Referencia, out var data) || data > DateTime.Today)
                    return "Data de referência do estoque inválida: '" + arquivo.Referencia + "'.";
                foreach (XmlNode produto in mensagem.SelectNodes("DadosEstoque/Produtos/Produto"))
                    if (Valor(produto, "Descricao") == "" || !Decimal(Valor(produto, "Quantidade")))
                        return "Produto " + Valor(produto, "CodigoProprio") + " sem descrição ou quantidade.";
            }
            var anterior = _arquivos.FirstOrDefault(a => a != arquivo && a.Situacao == 1 && a.Tipo == arquivo.Tipo && a.Ie == arquivo.Ie && a.Ecf == arquivo.Ecf && a.Referencia == arquivo.Referencia);
            return anterior == null ? null : "Arquivo já recebido com o recibo " + anterior.Recibo + ".";
        }

        private static void Processar(Arquivo arquivo)
        {
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.LoadXml(arquivo.Xml);
            arquivo.Mensagem = Erro(arquivo, doc);
            arquivo.Situacao = arquivo.Mensagem == null ? 1 : 2;
            arquivo.Mensagem = arquivo.Mensagem ?? "Arquivo processado com sucesso.";
        }

        private static string Nome(X509Certificate2 certificado) => certificado.GetNameInfo(X509NameType.SimpleName, false)?.Split(':')[0];

        [Operacao("SEFAZ", "Enviar")]
        public static string Enviar(Contexto c, XmlElement operacao, XmlElement header)
        {
            try
            {
                var doc = Ler(operacao, out var certificado, "ReducaoZ", "Estoque");
                var mensagem = doc.DocumentElement.SelectSingleNode("Mensagem") ?? doc.CreateElement("Mensagem");
                var arquivo = new Arquivo
                {
                    Recibo = Comum.NovoProtocolo("42"),
                    Tipo = doc.DocumentElement.LocalName,
                    Ie = Valor(mensagem, "Estabelecimento/Ie"),
                    Ecf = Valor(mensagem, "Ecf/NumeroFabricacao"),
                    Referencia = Valor(mensagem, doc.DocumentElement.LocalName == "ReducaoZ" ? "Ecf/DadosReducaoZ/CRZ" : "DadosEstoque/DataReferencia"),
                    Assinante = certificado.Thumbprint,
                    NomeEmpresarial = Nome(certificado),
                    Xml = doc.OuterXml
                };
                Processar(arquivo);
                _arquivos.Add(arquivo);
                return Resultado(operacao, Resposta(arquivo.Recibo, arquivo.Situacao, arquivo.Mensagem));
            }
            catch (Recusa r) { return Resultado(operacao, Resposta("", 2, r.Message)); }
        }

        /// <summary>The file of the Recibo in the signed message, sent by the same certificate.</summary>
        private static Arquivo DoRecibo(XmlDocument doc, X509Certificate2 certificado)
        {
            var recibo = Valor(doc.DocumentElement, "Mensagem/Recibo");
            var arquivo = _arquivos.FirstOrDefault(a => a.Recibo == recibo);
            if (arquivo == null) throw new Recusa("Recibo " + recibo + " não encontrado.");
            if (arquivo.Assinante != certificado.Thumbprint) throw new Recusa("Recibo " + recibo + " enviado por outro certificado.");
            return arquivo;
        }

        [Operacao("SEFAZ", "Consultar")]
        public static string Consultar(Contexto c, XmlElement operacao, XmlElement header)
        {
            try
            {
                var arquivo = DoRecibo(Ler(operacao, out var certificado, "ConsultarProcessamentoArquivo"), certificado);
                return Resultado(operacao, Resposta(arquivo.Recibo, arquivo.Situacao, arquivo.Mensagem));
            }
            catch (Recusa r) { return Resultado(operacao, Resposta("", 2, r.Message)); }
        }

        [Operacao("SEFAZ", "CancelarArquivo")]
        public static string Cancelar(Contexto c, XmlElement operacao, XmlElement header)
        {
            try
            {
                var doc = Ler(operacao, out var certificado, "Manutencao");
                var arquivo = DoRecibo(doc, certificado);
                if (arquivo.Situacao == 3) throw new Recusa("Arquivo do recibo " + arquivo.Recibo + " já cancelado.");
                if (Valor(doc.DocumentElement, "Mensagem/Motivo").Length < 15) throw new Recusa("Motivo do cancelamento deve ter ao menos 15 caracteres.");
                arquivo.Situacao = 3;
                arquivo.Mensagem = "Cancelado: " + Valor(doc.DocumentElement, "Mensagem/Motivo");
                return Resultado(operacao, Resposta(arquivo.Recibo, arquivo.Situacao, arquivo.Mensagem));
            }
            catch (Recusa r) { return Resultado(operacao, Resposta("", 2, r.Message)); }
        }

        [Operacao("SEFAZ", "ReprocessarArquivo")]
        public static string Reprocessar(Contexto c, XmlElement operacao, XmlElement header)
        {
            try
            {
                var arquivo = DoRecibo(Ler(operacao, out var certificado, "Manutencao"), certificado);
                if (arquivo.Situacao != 2) throw new Recusa("Só arquivos processados com erro podem ser reprocessados (recibo " + arquivo.Recibo + ": " + _descricoes[arquivo.Situacao] + ").");
                Processar(arquivo);
                return Resultado(operacao, Resposta(arquivo.Recibo, arquivo.Situacao, arquivo.Mensagem));
            }
            catch (Recusa r) { return Resultado(operacao, Resposta("", 2, r.Message)); }
        }

        private static XElement Pendencias(IEnumerable<Arquivo> comErro, string descricao) =>
            new XElement("Pendencias", new XElement("Pendencia", new XElement("Codigo", 2), new XElement("Descricao", descricao), new XElement("Quantidade", comErro.Count())));

        [Operacao("SEFAZ", "ConsultarPendenciasContribuinte")]
        public static string PendenciasContribuinte(Contexto c, XmlElement operacao, XmlElement header)
        {
            try
            {
                var ie = Valor(Ler(operacao, out _, "ConsultarPendenciasContribuinte").DocumentElement, "Mensagem/IE");
                if (ie == "") throw new Recusa("Inscrição estadual não informada.");
                var comErro = _arquivos.Where(a => a.Ie == ie && a.Situacao == 2).ToList();
                var resposta = new XElement("Resposta", new XAttribute("Versao", "1.0"), new XElement("IE", ie),
                    new XElement("ReducoesZ", comErro.Where(a => a.Tipo == "ReducaoZ").GroupBy(a => a.Ecf).Select(g =>
                        new XElement("Ecf", new XElement("NumeroFabricacaoEcf", g.Key), new XElement("SituacaoPafEcfCodigo", 1),
                            new XElement("SituacaoPafEcfDescricao", "Com pendências"), new XElement("QuantidadePendencias", g.Count()),
                            Pendencias(g, "Redução Z processada com erro")))),
                    new XElement("Estoques", comErro.Where(a => a.Tipo == "Estoque").GroupBy(a => a.Referencia).Select(g =>
                        new XElement("Estoque", new XElement("DataReferencia", g.Key), Pendencias(g, "Estoque processado com erro")))));
                return Resultado(operacao, resposta);
            }
            catch (Recusa r) { return Resultado(operacao, Resposta("", 2, r.Message)); }
        }

        [Operacao("SEFAZ", "ConsultarPendenciasDesenvolvedorPafEcf")]
        public static string PendenciasDesenvolvedor(Contexto c, XmlElement operacao, XmlElement header)
        {
            try
            {
                var cnpj = Valor(Ler(operacao, out _, "ConsultarPendenciasDesenvolvedorPafEcf").DocumentElement, "Mensagem/CNPJ");
                if (cnpj.Length != 14 || !cnpj.All(char.IsDigit)) throw new Recusa("CNPJ do desenvolvedor inválido: '" + cnpj + "'.");
                var resposta = new XElement("Resposta", new XAttribute("Versao", "1.0"), new XElement("CNPJ", cnpj),
                    new XElement("Estabelecimentos", _arquivos.GroupBy(a => a.Ie).Select(g =>
                        new XElement("Estabelecimento", new XElement("IE", g.Key), new XElement("NomeEmpresarial", g.Last().NomeEmpresarial),
                            new XElement("QuantidadePendencias", g.Count(a => a.Situacao == 2))))));
                return Resultado(operacao, resposta);
            }
            catch (Recusa r) { return Resultado(operacao, Resposta("", 2, r.Message)); }
        }
    }
}
