/*
 * Base for the Bloco X submissions. A subclass fills ArquivoXML, the company record and the
 * folders, then calls the protected send, query or maintenance methods. Each call wraps its XML in
 * a SOAP 1.1 envelope, posts it with the client certificate, unwraps the operation's Result and
 * parses it into Retorno, which later checks read. The web service methods never let an exception
 * out: they set _Erro and return false or null. Send and maintenance answers are saved as a
 * receipt only when _caminhoPastaFinal and NomeArquivo are set. The conversion helpers format
 * values as the XML expects.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;
using BancoDeDados.POCO;

namespace EnvioDeArquivosXML.Base
{
    /// <summary>
    /// Base dos envios do Bloco X: pastas dos arquivos, certificado digital da empresa, assinatura,
    /// chamadas ao web service do Bloco X (SOAP) e leitura da resposta em Retorno.
    /// </summary>
    public abstract class EnvioArquivos
    {
        /// <summary>
        /// Endereço do web service do Bloco X; SEFAZ_URL, quando definida, troca o esquema, o host e a porta.
        /// </summary>
        private const string EnderecoBlocoX = "https://webservices.sef.sc.gov.br/wsDfeSiv/BlocoX.asmx";
        /// <summary>
        /// Namespace of the SOAP operations; it also prefixes SOAPAction and is used to find the
        /// Result element.
        /// </summary>
        private const string NamespaceBlocoX = "http://webservices.sef.sc.gov.br/wsDfeSiv/";

        /// <summary>
        /// SelecionarCertificadoDigital accepts a null record here, but XmlElementEstabelecimento
        /// needs it set.
        /// </summary>
        protected Empresa _registrosEmpresa;
        /// <summary>
        /// When null, AssinarArquivo fills this field. Once it is set, ChamarWebService also sends
        /// it as the TLS client certificate.
        /// </summary>
        protected X509Certificate2 _CertificadoDigital;
        protected string _caminhoPasta;
        protected string _caminhoPastaGerado;
        protected string _caminhoPastaAssinado;
        /// <summary>
        /// This folder is not set by the base; until a subclass sets it and NomeArquivo,
        /// GuardarRecibo writes nothing.
        /// </summary>
        protected string _caminhoPastaFinal;
        protected string NomeArquivo;
        protected string _numeroCredenciamentoJrpdv;
        /// <summary>
        /// EnviarArquivo, CancelarArquivo and ReprocessarArquivo all post this same document, so a
        /// subclass loads it before each of those calls.
        /// </summary>
        protected XmlDocument ArquivoXML = new XmlDocument();

        /// <summary>
        /// Mensagem da última falha; fica nula enquanto nada falha.
        /// </summary>
        public string _Erro;

        /// <summary>
        /// Resposta do web service à última chamada.
        /// </summary>
        public RetornoEnvioXML Retorno { get; private set; } = new RetornoEnvioXML();

        protected EnvioArquivos(string caminhoArquivo)
        {
            // Every folder hangs off caminhoArquivo\BlocoX, including the Schemas folder that
            // ValidarSchema reads; for example, "C:\Dados" gives "C:\Dados\BlocoX\Gerados\".
            _caminhoPasta = Path.Combine(caminhoArquivo, "BlocoX");
            // The trailing separator lets callers append a file name by plain concatenation.
            _caminhoPastaGerado = Path.Combine(_caminhoPasta, "Gerados") + Path.DirectorySeparatorChar;
            _caminhoPastaAssinado = Path.Combine(_caminhoPasta, "Assinados") + Path.DirectorySeparatorChar;
        }

        #region CERTIFICADO E ASSINATURA

        /// <summary>
        /// Certificado da empresa no repositório CurrentUser\My, pelo nome, número de série ou
        /// impressão digital gravado no banco; com exibirSelecao, na falta dele, o usuário escolhe.
        /// </summary>
        protected X509Certificate2 SelecionarCertificadoDigital(bool exibirSelecao)
        {
            // Only the current user's personal store is searched; it is opened read-only and
            // closed in finally even when nothing is found.
            X509Store repositorio = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            repositorio.Open(OpenFlags.ReadOnly);
            try
            {
                // A null company or certificate name becomes "", which skips the lookup.
                string nome = (_registrosEmpresa?.NomeCertificado ?? "").Trim();
                // Expired and not-yet-valid certificates are dropped first, so neither the match
                // nor the dialog offers them; false keeps certificates whose chain does not
                // validate.
                X509Certificate2Collection validos = repositorio.Certificates.Find(X509FindType.FindByTimeValid, DateTime.Now, false);
                // The stored text may be a serial number or thumbprint, compared whole and
                // ignoring case, or any part of the subject; the first match wins, so "Loja"
                // matches "CN=Loja Centro".
                X509Certificate2 certificado = nome == "" ? null : validos.Cast<X509Certificate2>().FirstOrDefault(c =>
                    string.Equals(c.SerialNumber, nome, StringComparison.OrdinalIgnoreCase)
                    || string.Equals(c.Thumbprint, nome, StringComparison.OrdinalIgnoreCase)
                    || c.Subject.IndexOf(nome, StringComparison.OrdinalIgnoreCase) >= 0);

                // The dialog lists every currently valid certificate, not only the name matches;
                // cancelling leaves the collection empty.
                if (certificado == null && exibirSelecao)
                {
                    X509Certificate2Collection escolhido = X509Certificate2UI.SelectFromCollection(validos, "Certificado digital",
                        "Selecione o certificado digital da empresa", X509SelectionFlag.SingleSelection);
                    if (escolhido.Count > 0) certificado = escolhido[0];
                }

                // Without the dialog, or when it is cancelled, a missing certificate is an error
                // that names what was searched.
                if (certificado == null)
                    throw new Exception("Certificado digital \"" + nome + "\" não encontrado.");
                return certificado;
            }
            finally
            {
                repositorio.Close();
            }
        }

        /// <summary>
        /// Assina uma cópia do documento (referência ao documento inteiro, transformação envelopada)
        /// e põe a assinatura em tagPai ou, vazia, em tagAssinatura.
        /// </summary>
        protected XmlDocument AssinarArquivo(string tagAssinatura, XmlDocument documento, string tagPai)
        {
            // Signing never opens the dialog; it relies on the stored name alone.
            if (_CertificadoDigital == null)
                _CertificadoDigital = SelecionarCertificadoDigital(false);

            // Copying through OuterXml leaves the caller's document unsigned; whitespace is not
            // preserved in the copy.
            XmlDocument assinado = new XmlDocument { PreserveWhitespace = false };
            assinado.LoadXml(documento.OuterXml);

            // The signature tag must occur exactly once; zero or several occurrences stop the
            // signing.
            if (assinado.GetElementsByTagName(tagAssinatura).Count != 1)
                throw new Exception("A tag de assinatura " + tagAssinatura + ", não foi encontrada.");
            // tagPai must name an element present in the document; its first occurrence receives
            // the signature.
            XmlNode destino = assinado.GetElementsByTagName(string.IsNullOrEmpty(tagPai) ? tagAssinatura : tagPai).Item(0);

            // An empty Uri references the whole document. The enveloped transform keeps the
            // signature out of its own digest, and C14N canonicalises before hashing.
            Reference reference = new Reference { Uri = "" };
            reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
            reference.AddTransform(new XmlDsigC14NTransform());

            KeyInfo keyInfo = new KeyInfo();
            // Embedding the certificate in KeyInfo lets the receiver verify the signature without
            // a separate key.
            keyInfo.AddClause(new KeyInfoX509Data(_CertificadoDigital));

            // The certificate must carry an accessible private key.
            SignedXml signedXml = new SignedXml(assinado) { SigningKey = _CertificadoDigital.PrivateKey, KeyInfo = keyInfo };
            signedXml.AddReference(reference);
            signedXml.ComputeSignature();

            // The signature is imported into the copy and appended as the destination's last
            // child.
            destino.AppendChild(assinado.ImportNode(signedXml.GetXml(), true));
            return assinado;
        }

        #endregion

        #region WEB SERVICE

        /// <summary>
        /// Envia ArquivoXML (já assinado). True quando o web service respondeu; a situação está em Retorno.
        /// </summary>
        protected bool EnviarArquivo(string xsd)
        {
            try
            {
                // A schema error throws before anything is sent, so an invalid file never reaches
                // the service.
                ValidarSchema(ArquivoXML, xsd);
                // True means only that the service answered; the caller reads Retorno to learn
                // whether the file was accepted.
                GuardarRecibo(ChamarWebService("Enviar", ArquivoXML.OuterXml));
                return true;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Consulta a situação do arquivo do recibo (protocolo) informado.
        /// </summary>
        protected bool ConsultarArquivo(string protocolo)
        {
            try
            {
                XDocument consulta = new XDocument(new XDeclaration("1.0", "utf-8", ""),
                    new XElement("ConsultarProcessamentoArquivo", new XAttribute("Versao", "1.0"),
                        new XElement("Mensagem", new XElement("Recibo", protocolo))));
                XmlDocument documento = new XmlDocument();
                // Reading the XDocument through an XmlReader produces the XmlDocument that
                // AssinarArquivo needs.
                documento.Load(consulta.CreateReader());
                // With tagPai empty, the signature goes inside the root
                // ConsultarProcessamentoArquivo element.
                ChamarWebService("Consultar", AssinarArquivo("ConsultarProcessamentoArquivo", documento, "").OuterXml);
                return true;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Envia a Manutencao assinada de ArquivoXML pedindo o cancelamento do arquivo.
        /// </summary>
        protected bool CancelarArquivo()
        {
            return Manutencao("CancelarArquivo");
        }

        /// <summary>
        /// Envia a Manutencao assinada de ArquivoXML pedindo o reprocessamento do arquivo.
        /// </summary>
        protected bool ReprocessarArquivo()
        {
            return Manutencao("ReprocessarArquivo");
        }

        private bool Manutencao(string operacao)
        {
            try
            {
                // Unlike EnviarArquivo, maintenance skips schema validation.
                GuardarRecibo(ChamarWebService(operacao, ArquivoXML.OuterXml));
                // Situação 2: o pedido foi recusado ou o arquivo continua com erro.
                if (Retorno.SituacaoProcessamentoCodigo == 2)
                {
                    _Erro = Retorno.Mensagem;
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Both pending-item queries validate their own XML and return the parsed answer, or null
        /// with _Erro set.
        /// </summary>
        protected XmlDocument ConsultarPendenciasContribuinte(string xml, string xsd)
        {
            return Consultar("ConsultarPendenciasContribuinte", xml, xsd);
        }

        protected XmlDocument ConsultarPendenciasDesenvolvedorPafEcf(string xml, string xsd)
        {
            return Consultar("ConsultarPendenciasDesenvolvedorPafEcf", xml, xsd);
        }

        private XmlDocument Consultar(string operacao, string xml, string xsd)
        {
            try
            {
                XmlDocument documento = new XmlDocument();
                documento.LoadXml(xml);
                ValidarSchema(documento, xsd);
                XmlDocument resposta = ChamarWebService(operacao, xml);
                // Code 2 is thrown so that it reaches the catch below; the caller gets null, and
                // _Erro holds the service message.
                return Retorno.SituacaoProcessamentoCodigo == 2 ? throw new Exception(Retorno.Mensagem) : resposta;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Valida o documento pelo schema, quando o arquivo do schema está na pasta Schemas do Bloco X.
        /// </summary>
        private void ValidarSchema(XmlDocument documento, string xsd)
        {
            // The ?? keeps Path.Combine from throwing on a null xsd; that case returns on the next
            // line.
            string schema = Path.Combine(_caminhoPasta, "Schemas", xsd ?? "");
            // A missing schema name or file means the document goes out unvalidated.
            if (string.IsNullOrEmpty(xsd) || !File.Exists(schema)) return;
            documento.Schemas.Add(null, schema);
            // Only errors stop the document, and warnings pass. The first error leaves Validate as
            // an exception naming the schema.
            documento.Validate((s, e) => { if (e.Severity == XmlSeverityType.Error) throw new Exception("Arquivo fora do schema " + xsd + ": " + e.Message); });
        }

        private void GuardarRecibo(XmlDocument resposta)
        {
            // A folder "...\Final" and NomeArquivo "X.xml" save "...\Final\Recibo_X.xml".
            if (!string.IsNullOrEmpty(_caminhoPastaFinal) && !string.IsNullOrEmpty(NomeArquivo))
                resposta.Save(_caminhoPastaFinal + Path.DirectorySeparatorChar + "Recibo_" + NomeArquivo);
        }

        private static string EnderecoWebService()
        {
            // The fixed address keeps its .asmx path; for example, a value with host localhost and
            // port 8080 sends to that same path on localhost:8080.
            string sefaz = Environment.GetEnvironmentVariable("SEFAZ_URL");
            if (string.IsNullOrEmpty(sefaz)) return EnderecoBlocoX;
            // An invalid SEFAZ_URL throws here, and the callers turn that into _Erro.
            Uri destino = new Uri(sefaz);
            return new UriBuilder(EnderecoBlocoX) { Scheme = destino.Scheme, Host = destino.Host, Port = destino.Port }.Uri.ToString();
        }

        /// <summary>
        /// Chama a operação (SOAP 1.1, parâmetro pXml) e lê a resposta em Retorno.
        /// </summary>
        private XmlDocument ChamarWebService(string operacao, string xml)
        {
            // The payload is escaped and sent as text inside pXml, so the service receives it as a
            // string parameter, not as nested XML.
            string envelope = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>"
                + "<" + operacao + " xmlns=\"" + NamespaceBlocoX + "\"><pXml>" + SecurityElement.Escape(xml) + "</pXml></" + operacao + "></soap:Body></soap:Envelope>";

            HttpWebRequest requisicao = (HttpWebRequest)WebRequest.Create(EnderecoWebService());
            requisicao.Method = "POST";
            requisicao.ContentType = "text/xml; charset=utf-8";
            // SOAP 1.1 expects a quoted SOAPAction; here it is the namespace plus the operation
            // name.
            requisicao.Headers.Add("SOAPAction", "\"" + NamespaceBlocoX + operacao + "\"");
            if (_CertificadoDigital != null) requisicao.ClientCertificates.Add(_CertificadoDigital);
            byte[] corpo = Encoding.UTF8.GetBytes(envelope);
            using (Stream saida = requisicao.GetRequestStream()) saida.Write(corpo, 0, corpo.Length);

            string texto;
            try
            {
                using (WebResponse resposta = requisicao.GetResponse())
                using (StreamReader leitor = new StreamReader(resposta.GetResponseStream(), Encoding.UTF8))
                    texto = leitor.ReadToEnd();
            }
            catch (WebException ex) when (ex.Response != null)
            {
                // An HTTP error that has a body, such as a SOAP fault, is read so its faultstring
                // becomes the message; a body that is not XML is passed on as is, and errors
                // without a response propagate unchanged.
                using (StreamReader leitor = new StreamReader(ex.Response.GetResponseStream(), Encoding.UTF8))
                    texto = leitor.ReadToEnd();
                XmlDocument falha = new XmlDocument();
                try { falha.LoadXml(texto); } catch (XmlException) { throw new Exception(texto, ex); }
                // Without a faultstring element, the raw body text becomes the message.
                throw new Exception(falha.GetElementsByTagName("faultstring").Item(0)?.InnerText ?? texto, ex);
            }

            XmlDocument soap = new XmlDocument();
            soap.LoadXml(texto);
            // The answer element is the operation name plus Result in the service namespace, for
            // example EnviarResult for Enviar.
            XmlNode resultado = soap.GetElementsByTagName(operacao + "Result", NamespaceBlocoX).Item(0);
            if (resultado == null)
                throw new Exception("Resposta do web service do Bloco X sem " + operacao + "Result.");

            XmlDocument retorno = new XmlDocument();
            // The result's text is itself an XML document, which is parsed again to read its
            // fields.
            retorno.LoadXml(resultado.InnerText);
            // Retorno is replaced on each answered call. A missing code becomes 0, and the message
            // falls back to the description, then to "".
            Retorno = new RetornoEnvioXML
            {
                Protocolo = Texto(retorno, "Recibo"),
                SituacaoProcessamentoCodigo = Convert.ToInt32(Texto(retorno, "SituacaoProcessamentoCodigo") ?? "0"),
                Mensagem = Texto(retorno, "Mensagem") ?? Texto(retorno, "SituacaoProcessamentoDescricao") ?? "",
                DataEnvioXml = DateTime.Now,
                HoraEnvioXml = DateTime.Now
            };
            return retorno;
        }

        private static string Texto(XmlDocument documento, string tag)
        {
            // Only direct children of the root are searched; a missing root or tag gives null.
            return documento.DocumentElement?.SelectSingleNode(tag)?.InnerText;
        }

        #endregion

        #region ELEMENTOS COMUNS

        protected XElement XmlElementEstabelecimento()
        {
            // Requires _registrosEmpresa; only IE_RG is written.
            return new XElement("Estabelecimento", new XElement("Ie", _registrosEmpresa.IE_RG));
        }

        protected XElement XmlElementPafEcf()
        {
            return new XElement("PafEcf", new XElement("NumeroCredenciamento", _numeroCredenciamentoJrpdv));
        }

        #endregion

        #region CONVERSÕES

        /// <summary>
        /// The fixed pt-BR culture gives a comma decimal separator whatever the machine's settings.
        /// </summary>
        private static readonly CultureInfo _cultura = new CultureInfo("pt-BR");

        /// <summary>
        /// These wrappers share ConvertDecimal. Math.Round on a decimal rounds half to even, so
        /// 2.345 becomes 2,34 and 2.355 becomes 2,36.
        /// </summary>
        protected static string ConvertValorBrutoDiario(decimal valor) => ConvertDecimal(valor);

        protected static string ConvertValorGradeTotal(decimal valor) => ConvertDecimal(valor);

        protected static string ConvertValorTotalizadorParcial(decimal valor) => ConvertDecimal(valor);

        /// <summary>
        /// Valor com duas casas e vírgula decimal, como o Bloco X pede (1234,50).
        /// </summary>
        protected static string ConvertDecimal(decimal valor) => Math.Round(valor, 2).ToString("0.00", _cultura);

        /// <summary>
        /// Quantidade com três casas e vírgula decimal (2,500).
        /// </summary>
        protected static string ConvertDecimalQuantidade(decimal valor) => Math.Round(valor, 3).ToString("0.000", _cultura);

        /// <summary>
        /// Código de barras de 13 dígitos com dígito verificador correto.
        /// </summary>
        protected static bool ValidarEAN13(string codigo)
        {
            // A null code, a wrong length or any non-digit fails before the checksum.
            if (codigo == null || codigo.Length != 13 || !codigo.All(char.IsDigit)) return false;
            int soma = 0;
            // Weights alternate 1 and 3 from the left over the first 12 digits; 400638133393 sums
            // to 89, so the check digit is (10 - 9) % 10 = 1.
            for (int i = 0; i < 12; i++)
                soma += (codigo[i] - '0') * (i % 2 == 0 ? 1 : 3);
            // The outer % 10 turns a sum ending in 0 into check digit 0 instead of 10.
            return (10 - soma % 10) % 10 == codigo[12] - '0';
        }

        /// <summary>
        /// Tira acentos e deixa só letras, dígitos, espaço e . , - /
        /// </summary>
        protected static string RemoveCaracteresEspeciais(string texto)
        {
            if (string.IsNullOrEmpty(texto)) return "";
            StringBuilder limpo = new StringBuilder();
            // FormD splits each accented letter into its base letter plus a combining mark, so
            // "ação" ends as "acao".
            foreach (char c in texto.Normalize(NormalizationForm.FormD))
            {
                // Combining marks are dropped here; other symbols fall to the filter below.
                if (CharUnicodeInfo.GetUnicodeCategory(c) == UnicodeCategory.NonSpacingMark) continue;
                if (char.IsLetterOrDigit(c) || " .,-/".IndexOf(c) >= 0) limpo.Append(c);
            }
            // Recomposes and trims the ends; inner runs of spaces stay.
            return limpo.ToString().Normalize(NormalizationForm.FormC).Trim();
        }

        /// <summary>
        /// Situação tributária do Bloco X pelo CST do ICMS (dois últimos dígitos).
        /// </summary>
        protected static string SituacaoTributaria(string cst)
        {
            string codigo = (cst ?? "").Trim();
            // Codes longer than two characters keep their last two, so "060" reads as "60".
            codigo = codigo.Length > 2 ? codigo.Substring(codigo.Length - 2) : codigo;
            switch (codigo)
            {
                case "10": case "30": case "60": case "70": return "SubstituicaoTributaria";
                case "40": return "Isento";
                case "41": case "50": case "51": return "NaoTributado";
                // Anything else, including "" or codes such as "00" and "20", counts as Tributado.
                default: return "Tributado";
            }
        }

        /// <summary>
        /// Alíquota de um item tributado, tirada do código de ICMS ("T17", "17", "1700", "17,00"); zero nos demais.
        /// </summary>
        protected static string ValAliquota(string cst, string codigoIcms)
        {
            // Every non-taxed item gets 0,00.
            if (SituacaoTributaria(cst) != "Tributado") return ConvertDecimal(0);
            // Keeps digits and separators and turns dots into commas: "T17" gives "17", and
            // "17.00" gives "17,00".
            string numero = new string((codigoIcms ?? "").Where(c => char.IsDigit(c) || c == ',' || c == '.').ToArray()).Replace('.', ',');
            // Nothing parseable, such as "F" or "", yields 0,00.
            if (!decimal.TryParse(numero, NumberStyles.Number, _cultura, out decimal aliquota)) return ConvertDecimal(0);
            // A four-digit number with no separator is read as hundredths, so "1700" becomes
            // 17,00, while "170" stays 170,00.
            if (numero.IndexOf(',') < 0 && numero.Length == 4) aliquota /= 100;
            return ConvertDecimal(aliquota);
        }

        #endregion
    }
}
