/*
 * Builds the stock report XML for a reference date, signs it with an enveloped XML-DSig signature
 * and sends it. It then records the returned protocol, updating an earlier unaccepted record for
 * the same date or inserting a new one. RequisitoLIX drives the steps in order: it sets
 * NomeArquivo and DataFinal and looks up the prior record. Estoque_GeraArquivo fills the base
 * ArquivoXML, Estoque_AssinarArquivo appends the Signature to it, and EnviarArquivo fills Retorno.
 * The class can also check a protocol's status and count reports that have no protocol yet.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;
using BancoDeDados;
using BancoDeDados.POCO;
using EnvioDeArquivosXML.Base;

namespace EnvioDeArquivosXML
{
    public class EnvioEstoque_RequisitoLIX : EnvioArquivos
    {
        /// <summary>
        /// Id of the record for DataFinal whose status code is not 1; 0 means a new row will be
        /// inserted.
        /// </summary>
        private int _Id;
        /// <summary>
        /// Reference date that the element builders read; RequisitoLIX must set it before
        /// generation.
        /// </summary>
        private DateTime DataFinal { get; set; }
        private readonly RALTERO_Banco _jrDataBaseODBC = new RALTERO_Banco();
        
        /// <summary>
        /// Creates the base, signed and receipts folders, and makes the receipts folder the final
        /// path. Construction fails if no company record exists.
        /// </summary>
        public EnvioEstoque_RequisitoLIX(string numeroCredenciamento, string caminhoArquivo) : base(caminhoArquivo)
        {
            _numeroCredenciamentoJrpdv = numeroCredenciamento;
            if (!System.IO.Directory.Exists(_caminhoPasta))
            {
                System.IO.Directory.CreateDirectory(_caminhoPasta);
            }

            if (!System.IO.Directory.Exists(_caminhoPastaAssinado))
            {
                System.IO.Directory.CreateDirectory(_caminhoPastaAssinado);
            }

            if (!System.IO.Directory.Exists(_caminhoPasta + @"\Recibos dos Arquivos com Informações do Estoque Mensal do Estabelecimento"))
            {
                System.IO.Directory.CreateDirectory(_caminhoPasta + @"\Recibos dos Arquivos com Informações do Estoque Mensal do Estabelecimento");
            }

            _caminhoPastaFinal = _caminhoPasta + @"\Recibos dos Arquivos com Informações do Estoque Mensal do Estabelecimento";
            
            _registrosEmpresa = _jrDataBaseODBC.Empresa_SelecaoRegistro("").FirstOrDefault();
            if (_registrosEmpresa == null)
                throw new Exception("Empresa não configurada no sistema VALLAREN.");
        }

        /// <summary>
        /// Leaves the credential number, receipts folder and company record unset.
        /// </summary>
        public EnvioEstoque_RequisitoLIX(string caminhoArquivo) : base(caminhoArquivo)
        {
        }

        /// <summary>
        /// Only a successful lookup writes the status to the database; false leaves it unchanged.
        /// </summary>
        public bool ConsultarEnvio(string protocolo)
        {
            if (ConsultarArquivo(protocolo))
            {
                _jrDataBaseODBC.Protocolo_Consulta(protocolo, Retorno.SituacaoProcessamentoCodigo, Retorno.Mensagem);
                return true;
            }
            else
            {
                return false;
            }
        }

        public int ConsultaEstoquesPendentes()
        {
            // Counts the stock reports saved without a protocol, as the pending list shows them.
            return _jrDataBaseODBC.Produto_SelecaoEnvioEstoqueXML(" WHERE protocolo = '' ").Count;
        }

        public bool RequisitoLIX(DateTime data)
        {
            // One file name per reference day, from yyyy_MM_dd, so sending the same date again
            // overwrites the saved files.
            NomeArquivo = "Estoque" + data.ToString("yyyy_MM_dd") + ".xml";
            DataFinal = data;

            try
            {
                _Id = 0;
                // Looks for records for the same date whose status code is not 1. The first one's
                // Id is reused so that a resend updates that row instead of adding one.
                List<RetornoEnvioXML> listaRetornoXml = _jrDataBaseODBC.Produto_SelecaoEnvioEstoqueXML(" WHERE DataReferencia = '" + DataFinal.ToString("yyyy-MM-dd") + "' AND situacaoprocessamentocodigo <> 1 ");
                if (listaRetornoXml.Count != 0)
                {
                    _Id = listaRetornoXml.First().Id;
                }

                Estoque_GeraArquivo();

                // Must precede signing, which reads this certificate's private key.
                _CertificadoDigital = SelecionarCertificadoDigital(false);
                // A signing failure sets _Erro and nothing is sent.
                if (!Estoque_AssinarArquivo()) return false;

                if (EnviarArquivo("estoque.xsd"))
                {
                    // A status of 2 with a message is thrown, caught below and stored in _Erro, so
                    // such a rejection is never saved.
                    if (Retorno.Mensagem != "" && Retorno.SituacaoProcessamentoCodigo == 2)
                    {
                        throw new Exception(Retorno.Mensagem.ToString());
                    }

                    RetornoEnvioXML _regRetornoXml = new RetornoEnvioXML()
                    {
                        Protocolo = Retorno.Protocolo,
                        DataEnvioXml = Retorno.DataEnvioXml,
                        DataReferencia = DataFinal,
                        Id = _Id
                    };

                    // Status 2 only gets here with an empty message, and then the stored XML is
                    // empty text.
                    _regRetornoXml.Xml = Retorno.SituacaoProcessamentoCodigo == 2 ? "" :  ArquivoXML.OuterXml;

                    if (_Id == 0)
                    {
                        // The insert returns the new row's Id, which is kept in _Id.
                        _Id = _jrDataBaseODBC.Produto_EnvioEstoqueXML_Insert(_regRetornoXml);
                    }
                    else
                    {
                        _jrDataBaseODBC.Produto_EnvioEstoqueXML_Update(_regRetornoXml);
                    }

                    return true;
                }
                return false;
            }

            catch (Exception ex)
            {

                _Erro = ex.Message;
                return false;
            }

        }

        /// <summary>
        /// Only makes sure the generated folder exists, then returns true.
        /// </summary>
        private bool Estoque_CarregaArquivo()
        {
            #region GRAVA ARQUIVO XML ASSINADO
            if (!System.IO.Directory.Exists(_caminhoPastaGerado)) System.IO.Directory.CreateDirectory(_caminhoPastaGerado);
            #endregion

            try
            {
                return true;
            }
            catch (Exception)
            {
                throw;
            }
        }
        
        /// <summary>
        /// Builds Estoque(Versao=1.0) &gt; Mensagem holding the establishment, PAF-ECF and
        /// DadosEstoque elements, in that order. It saves the unsigned copy and loads it into
        /// ArquivoXML.
        /// </summary>
        private bool Estoque_GeraArquivo()
        {
            #region GRAVA ARQUIVO XML GERADO
            if (!System.IO.Directory.Exists(_caminhoPastaGerado)) System.IO.Directory.CreateDirectory(_caminhoPastaGerado);

            XDocument _document = new XDocument(
                new XDeclaration("1.0", "utf-8", ""));
            _document.Add(new XElement("Estoque", new XAttribute("Versao", "1.0")));

            _document.Element("Estoque").Add(new XElement("Mensagem"));
            _document.Element("Estoque").Element("Mensagem").Add(XmlElementEstabelecimento());
            _document.Element("Estoque").Element("Mensagem").Add(XmlElementPafEcf());
            _document.Element("Estoque").Element("Mensagem").Add(XmlElementEstoque());

            _document.Save(_caminhoPastaGerado + NomeArquivo);
            // XmlDocument.Load replaces the prior content, so repeated runs do not stack
            // documents.
            ArquivoXML.Load(_document.CreateReader());

            RetornoEnvioXML _registroXML = new RetornoEnvioXML()
            {
                DataReferencia = DataFinal,
                Xml = ArquivoXML.OuterXml,
                Id = _Id
            };

            #endregion

            return true;
        }

        private bool Estoque_AssinarArquivo()
        {
            if (!System.IO.Directory.Exists(_caminhoPastaAssinado)) System.IO.Directory.CreateDirectory(_caminhoPastaAssinado);

            try
            {
                #region GRAVA ARQUIVO XML ASSINADO
                if (!System.IO.Directory.Exists(_caminhoPastaAssinado)) System.IO.Directory.CreateDirectory(_caminhoPastaAssinado);

                // Exactly one Estoque element is required, because the signature is appended to
                // the first one found.
                int _qtdeEstoque = ArquivoXML.GetElementsByTagName("Estoque").Count;
                if (_qtdeEstoque == 0) throw new Exception("A tag de assinatura Estoque, não foi encontrada.");
                if (_qtdeEstoque > 1) throw new Exception("A tag de assinatura Estoque, não foi encontrada.");

                //Cria a referencia à tag que devera ser assinada
                Reference reference = new Reference
                {
                    Uri = ""
                };

                //    //Adiciona os transforms
                XmlDsigEnvelopedSignatureTransform env = new XmlDsigEnvelopedSignatureTransform();
                // An empty Uri signs the whole document. The enveloped transform leaves the
                // Signature element out of the digest, so it can sit inside the signed tree.
                reference.AddTransform(env);

                XmlDsigC14NTransform c14 = new XmlDsigC14NTransform();
                // Canonicalization normalizes the XML before hashing, so the receiver computes the
                // same digest.
                reference.AddTransform(c14);

                //    //Informações do Certificado digital
                KeyInfo keyInfo = new KeyInfo();
                // Embeds the certificate so the receiver can verify the signature without another
                // lookup.
                keyInfo.AddClause(new KeyInfoX509Data(_CertificadoDigital));

                //    //Cria um objeto para passar as configurações do documento a ser asinado
                SignedXml signedXml = new SignedXml(ArquivoXML);
                // A certificate with no private key makes ComputeSignature fail, and the catch
                // reports that in _Erro.
                signedXml.SigningKey = _CertificadoDigital.PrivateKey;
                signedXml.AddReference(reference);
                signedXml.KeyInfo = keyInfo;
                signedXml.ComputeSignature();

                //    //Cria objeto contendo as defnições da assinatura
                XmlElement _Assinado = signedXml.GetXml();

                // GetXml returns an element owned by another document, so ImportNode is needed
                // before it can be appended as the last child of Estoque.
                ArquivoXML.GetElementsByTagName("Estoque").Item(0).AppendChild(ArquivoXML.ImportNode(_Assinado, true));

                System.Xml.XmlDocument _doc = new System.Xml.XmlDocument();
                _doc.PreserveWhitespace = false;
                // _doc becomes ArquivoXML itself, so the signed working document is what gets
                // saved.
                _doc = ArquivoXML;

                _doc.Save(_caminhoPastaAssinado + NomeArquivo);
                #endregion

                return true;
            }
            catch (Exception ex)
            {
                _Erro = ex.Message;
                return false;
            }
        }
        
        /// <summary>
        /// Builds DadosEstoque from DataReferencia (yyyy-MM-dd) and the Produtos list.
        /// </summary>
        private XElement XmlElementEstoque()
        {
            XElement _xmlEstoque = new XElement("DadosEstoque");
            _xmlEstoque.Add(new XElement("DataReferencia", DataFinal.ToString("yyyy-MM-dd")));
            _xmlEstoque.Add(XmlElementEstoqueProdutos());

            return _xmlEstoque;
        }

        private XElement XmlElementEstoqueProdutos()
        {
            List<Produto> produtos = _jrDataBaseODBC.Produto_SelecaoRegistro(DataFinal);
            // Takes the entries (entrsai 'E') whose dataemissao starts with the reference
            // year-month, as left(...,7) compares against yyyy-MM.
            List<Produto> compras = _jrDataBaseODBC.Produto_Movsaient_Lista("WHERE left(dataemissao,7) = '" + DataFinal.ToString("yyyy-MM") + "' AND entrsai = 'E'");
            XElement _xmlEstoqueProdutos = new XElement("Produtos");
            Int32 _qtdeProdutos = 0;
            string _cod = "";
            foreach (var produto in produtos)
            {
                // Zero stock is left out. Negative stock is kept: for example, -3 is written as
                // Quantidade 3 with SituacaoEstoque "Negativo".
                if (produto.Quantidade != 0)
                {
                    _qtdeProdutos++;
                    _cod = produto.CodFabr;
                    // Only the first purchase with a matching CodFabr is used. A product with no
                    // match keeps its own acquisition values.
                    var compra = compras.FirstOrDefault(x => x.CodFabr == produto.CodFabr);
                    if (compra != null)
                    {
                        produto.ValorTotalAquisicao = compra.ValorTotalAquisicao;
                        produto.QuantidadeTotalAquisicao = compra.QuantidadeTotalAquisicao;
                        produto.ValorTotalICMSDebitoFornecedor = compra.ValorTotalICMSDebitoFornecedor;
                        produto.ValorBaseCalculoICMSST = compra.ValorBaseCalculoICMSST;
                        produto.ValorTotalICMSST = compra.ValorTotalICMSST;
                    }
                    XElement _xmlEstoqueProdutosProduto = new XElement("Produto");
                    _xmlEstoqueProdutosProduto.Add(new XElement("Descricao", RemoveCaracteresEspeciais(produto.Descricao)));
                    // CodFabr fills both CodigoGTIN and CodigoProprio.
                    _xmlEstoqueProdutosProduto.Add(new XElement("CodigoGTIN", produto.CodFabr));
                    _xmlEstoqueProdutosProduto.Add(new XElement("CodigoCEST", produto.CodigoCEST));
                    _xmlEstoqueProdutosProduto.Add(new XElement("CodigoNCMSH", produto.CodigoNCM));
                    _xmlEstoqueProdutosProduto.Add(new XElement("CodigoProprio", produto.CodFabr));
                    _xmlEstoqueProdutosProduto.Add(new XElement("Quantidade", ConvertDecimalQuantidade(Math.Abs(produto.Quantidade))));
                    _xmlEstoqueProdutosProduto.Add(new XElement("QuantidadeTotalAquisicao", ConvertDecimalQuantidade(produto.QuantidadeTotalAquisicao)));
                    // An empty unit is sent as "UN".
                    _xmlEstoqueProdutosProduto.Add(new XElement("Unidade", produto.Unidade != "" ? produto.Unidade : "UN"));
                    _xmlEstoqueProdutosProduto.Add(new XElement("ValorUnitario", ConvertDecimalQuantidade(produto.ValorUnitario)));
                    // Quantities and unit values go through ConvertDecimalQuantidade, while money
                    // totals go through ConvertDecimal.
                    _xmlEstoqueProdutosProduto.Add(new XElement("ValorTotalAquisicao", ConvertDecimal(produto.ValorTotalAquisicao)));
                    _xmlEstoqueProdutosProduto.Add(new XElement("ValorTotalICMSDebitoFornecedor", ConvertDecimal(produto.ValorTotalICMSDebitoFornecedor)));
                    _xmlEstoqueProdutosProduto.Add(new XElement("ValorBaseCalculoICMSST", ConvertDecimal(produto.ValorBaseCalculoICMSST)));
                    _xmlEstoqueProdutosProduto.Add(new XElement("ValorTotalICMSST", ConvertDecimal(produto.ValorTotalICMSST)));
                    _xmlEstoqueProdutosProduto.Add(new XElement("SituacaoTributaria", SituacaoTributaria(produto.CST2)));
                    _xmlEstoqueProdutosProduto.Add(new XElement("Aliquota", ValAliquota(produto.CST2, produto.SituacaoTributaria)));
                    _xmlEstoqueProdutosProduto.Add(new XElement("IsArredondado", "true"));
                    // IPPT "P" maps to Proprio, and any other value to Terceiros.
                    _xmlEstoqueProdutosProduto.Add(new XElement("Ippt", produto.IPPT == "P" ? "Proprio" : "Terceiros"));
                    _xmlEstoqueProdutosProduto.Add(new XElement("SituacaoEstoque", produto.Quantidade >= 0 ? "Positivo" : "Negativo"));
                    _xmlEstoqueProdutos.Add(_xmlEstoqueProdutosProduto);
                }
            }

            return _xmlEstoqueProdutos;
        }
    }
}
