using System;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Security.Cryptography.Xml;
using NFSE.Utils;
using System.Web;
using NFSE.PublicServices;

namespace NFSE.Controllers.Publica
{
    /// <summary>
    /// Signs invoice XML with a certificate from the current user's personal store. Only
    /// AplicaAssinatura stores its result and message on the instance; XMLAssinatura sets only the
    /// message, and only when it fails.
    /// </summary>
    public class AssinaturaDigital
    {
        // Variaveis de classes
        private XmlDocument XMLDoc;
        private string msgResultado;

        /// <summary>
        /// Stays null until AplicaAssinatura succeeds.
        /// </summary>
        public XmlDocument XMLDocAssinado
        {
            get
            {
                return XMLDoc;
            }
        }

        public string XMLStringAssinado
        {
            // Throws NullReferenceException if no signed document has been stored yet.
            get { return XMLDoc.OuterXml; }
        }

        public string mensagemResultado
        {
            get { return msgResultado; }
        }

        // Método de busca do nome ou SN no Certificado Digital
        public X509Certificate2 BuscaNome(string Nome)
        {
            // On every failure path this empty certificate is returned, never null, so callers
            // must check it themselves.
            X509Certificate2 X509Cert = new X509Certificate2();
            try
            {
                // Instânciar a classe de acesso ao repositório de certificados.
                X509Store store = new X509Store("MY", StoreLocation.CurrentUser);
                // Abrir o repositório de certificados do usuário local.
                store.Open(OpenFlags.OpenExistingOnly);

                // Obter a coleção de certificados do repositório.
                X509Certificate2Collection collection = store.Certificates;
                X509Certificate2Collection collectionvalida = collection.Find(X509FindType.FindByTimeValid, DateTime.Now, false);
                // The picker and the name search both use this list: certificates valid today
                // whose key usage allows a digital signature.
                X509Certificate2Collection collectiontimevalid = collectionvalida.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, false);

                // Sem nome informado, o usuário escolhe o certificado
                if (Nome == "")
                {
                    // The dialog opens only for an empty string; a null name goes to the subject
                    // search below.
                    X509Certificate2Collection collectionfiltered =
                    X509Certificate2UI.SelectFromCollection(collectiontimevalid,
                    "Certificado(s) Digital(is) disponível(is)",
                    "Selecione o Certificado Digital para uso no aplicativo",
                    X509SelectionFlag.SingleSelection);

                    // The user cancelled or chose nothing.
                    if (collectionfiltered.Count == 0)
                    {
                        X509Cert.Reset();
                        System.Console.WriteLine("Nenhum certificado escolhido", "Atenção");
                    }
                    else
                    {
                        X509Cert = collectionfiltered[0];
                    }
                }
                else
                {
                    // The name must match the full subject distinguished name. If several
                    // certificates match, the first one wins.
                    X509Certificate2Collection collectionSub = collectiontimevalid.Find(X509FindType.FindBySubjectDistinguishedName, Nome, false);
                    if (collectionSub.Count == 0)
                    {
                        System.Console.WriteLine("Nenhum certificado válido foi encontrado com o nome informado: " + Nome, "Atenção");
                        X509Cert.Reset();
                    }
                    else
                    {
                        X509Cert = collectionSub[0];
                    }
                }

                // Fechar o repositório de certificados.
                store.Close();
                return X509Cert;
            }
            catch (Exception caught)
            {
                // Store errors are only written to the console and the empty certificate is
                // returned.
                System.Console.WriteLine(caught.Message);
                return X509Cert;
            }
        }

        // Método de assinatura digital
        public XmlDocument AplicaAssinatura(string XMLString, string RefUri, X509Certificate2 X509Cert, string RefUriMaster)
        {
            // Failure codes: 1 store access, 2 certificate not found, 3 load or parse error, 4 tag
            // missing, 5 tag repeated, 7 signing error. Only msgResultado reaches the caller.
            Int32 loopStop = 0;

            // Set first so that each failure path can overwrite it.
            msgResultado = "Assinatura realizada com sucesso";
            try
            {
                // Carregando o Certificado Digital do Repositório.
                string Nome = "";
                // A null certificate leaves the name empty, and the lookup below then runs with an
                // empty subject.
                if (X509Cert != null)
                {
                    Nome = X509Cert.Subject.ToString();
                }
                X509Certificate2 X509Cert2 = new X509Certificate2();

                // Instânciar a classe de acesso ao repositório de certificados.
                X509Store store2 = new X509Store("MY", StoreLocation.CurrentUser);
                // Abrir o repositório de certificados do usuário local.
                store2.Open(OpenFlags.OpenExistingOnly);

                // Obter a coleção de certificados do repositório.
                X509Certificate2Collection collection = store2.Certificates;

                // Localiza o certificado pelo nome do titular
                X509Certificate2Collection collectionfiltered =
                    collection.Find(X509FindType.FindBySubjectDistinguishedName, Nome, false);

                // The certificate is looked up again by subject, and the key is taken from the
                // first match in the store.
                if (collectionfiltered.Count == 0)
                {
                    loopStop = 2;
                    msgResultado = "Problemas no certificado digital";
                }
                else
                {
                    X509Cert2 = collectionfiltered[0];
                    string Key = X509Cert2.GetKeyAlgorithm().ToString();

                    // Verifica se a tag a ser assinada existe e se é unica
                    XmlDocument XML = new XmlDocument();
                    XML.PreserveWhitespace = false;
                    try
                    {
                        // Load takes a file path or URI, not XML text.
                        XML.Load(XMLString);  // Verifica se o XML está articulado corretamente
                        // The tag to sign must occur exactly once.
                        int qtdeRefUri = XML.GetElementsByTagName(RefUri).Count;
                        if (qtdeRefUri == 0)
                        {
                            loopStop = 4;
                            msgResultado = "A tag de assinatura " + RefUri.Trim() + " inexiste";
                        }
                        else
                        {
                            if (qtdeRefUri > 1)
                            {
                                loopStop = 5;
                                msgResultado = "A tag de assinatura " + RefUri.Trim() + " não é unica";
                            }
                            else
                            {
                                try
                                {
                                    // Cria objeto SignedXml dizendo qual Documento Xml será assinado
                                    SignedXml signedXml = new SignedXml(XML);

                                    // Atribuiumos ao SignedXml a chave privada do Certificado
                                    signedXml.SigningKey = X509Cert2.PrivateKey;

                                    // Cria Referencia
                                    Reference reference = new Reference();

                                    // Pega o uri que deve ser assinada
                                    /* Esta busca está sendo feita para que possa encontrar a tag a ser assinada
                                        * quando no XML em questão houver mais de um atributo Id */
                                    XmlAttributeCollection elemAtrib = XML.GetElementsByTagName(RefUri).Item(0).Attributes;
                                    // Only an attribute named exactly "id" in lowercase is used.
                                    // If several match, the last one sets the URI.
                                    foreach (XmlAttribute atrib in elemAtrib)
                                    {
                                        if (atrib.Name == "id")
                                        {
                                            // Cria referencia do objeto que está sendo assinado
                                            reference.Uri = "#" + atrib.InnerText;
                                        }
                                    }

                                    // Adiciona Transformados, neste momento somente adicionamos Envelopado e C14
                                    XmlDsigEnvelopedSignatureTransform TransformEnv = new XmlDsigEnvelopedSignatureTransform();
                                    // The signature is added inside the document afterwards, so
                                    // the enveloped transform keeps it out of the digest.
                                    reference.AddTransform(TransformEnv);

                                    XmlDsigC14NTransform TransformC14N = new XmlDsigC14NTransform();
                                    reference.AddTransform(TransformC14N);

                                    // Adciona o applicationXML criado assinado a variavel global
                                    signedXml.AddReference(reference);

                                    // Cria uma nova KeyInfo
                                    KeyInfo keyInfo = new KeyInfo();

                                    // Armazena a chave publica em KeyValue
                                    keyInfo.AddClause(new KeyInfoX509Data(X509Cert2));

                                    // Adiociona o KeyInfo a nossa Classe
                                    signedXml.KeyInfo = keyInfo;

                                    // Computa Assinatura XML
                                    signedXml.ComputeSignature();
                                    // SignedInfo goes out under "ds", so its value is signed again in that form.
                                    signedXml.Signature.SignatureValue = ValorPrefixado(signedXml, "ds", XML.DocumentElement, X509Cert2.PrivateKey);

                                    // Cria Elemento que ira armazenar a assinatura
                                    XmlElement signature;

                                    // Recebe elemento de assinatura ocmo XML
                                    signature = signedXml.GetXml();

                                    // Puts every xmldsig element under the "ds" prefix, for
                                    // example Signature becomes ds:Signature.
                                    SetPrefix("ds", signature);

                                    // Recebe documento assinado
                                    XmlElement applicationXML = signature;

                                    // Recebe XML que não foi assinado
                                    XML.GetElementsByTagName(RefUriMaster).Item(0).AppendChild(XML.ImportNode(applicationXML, true));

                                    // Atribuimos ao nosso objeto XmlDocument o valor colocado na classe.
                                    XMLDoc = new XmlDocument();
                                    XMLDoc.PreserveWhitespace = false;
                                    // XMLDoc ends up pointing at the same loaded document. The
                                    // empty document created just above is discarded.
                                    XMLDoc = XML;
                                    return XMLDoc;
                                }
                                catch (Exception caught)
                                {
                                    loopStop = 7;
                                    msgResultado = "Erro: Ao assinar o documento - " + caught.Message;
                                }
                            }
                        }
                    }
                    catch (Exception caught)
                    {
                        loopStop = 3;
                        msgResultado = "Erro: XML mal formado - " + caught.Message;
                    }
                }
            }
            catch (Exception caught)
            {
                loopStop = 1;
                msgResultado = "Erro: Problema ao acessar o certificado digital" + caught.Message;
            }
            // Every failure ends here with null; the reason is in mensagemResultado.
            return null;
        }

        private static void SetPrefix(string prefix, XmlElement signature)
        {
            // Matches the signature element itself and all of its descendants in the xmldsig
            // namespace.
            foreach (XmlNode n in signature.SelectNodes("descendant-or-self::*[namespace-uri()='http://www.w3.org/2000/09/xmldsig#']"))
                n.Prefix = prefix;
        }

        /// <summary>
        /// The signature value of SignedInfo under the prefix, canonicalized with the namespaces
        /// the root declares, as ComputeSignature does with the unprefixed SignedInfo.
        /// </summary>
        private static byte[] ValorPrefixado(SignedXml signedXml, string prefix, XmlElement raiz, AsymmetricAlgorithm chave)
        {
            XmlDocument info = new XmlDocument();
            info.AppendChild(info.ImportNode(signedXml.SignedInfo.GetXml(), true));
            SetPrefix(prefix, info.DocumentElement);
            foreach (XmlAttribute ns in raiz.Attributes)
                if ((ns.Prefix == "xmlns" || ns.Name == "xmlns") && !info.DocumentElement.HasAttribute(ns.Name))
                    info.DocumentElement.SetAttributeNode((XmlAttribute)info.ImportNode(ns, true));
            Transform c14n = signedXml.SignedInfo.CanonicalizationMethodObject;
            c14n.LoadInput(info);
            SignatureDescription descricao = (SignatureDescription)CryptoConfig.CreateFromName(signedXml.SignedInfo.SignatureMethod);
            return descricao.CreateFormatter(chave).CreateSignature(c14n.GetDigestedOutput(descricao.CreateDigest()));
        }

        // Método de assinatura digital NFS-e
        public XmlDocument XMLAssinatura(string XMLString, string RefUri, X509Certificate2 X509Cert, string plocalAssinatura, string prefix)
        {
            try
            {
                // A new key pair is generated here, separate from the certificate's key. Its
                // public part goes into KeyInfo below.
                RSACryptoServiceProvider Key = new RSACryptoServiceProvider();

                // Carrega o XML a ser assinado
                XmlDocument ArqXML = new XmlDocument();
                // XMLString is loaded as a path or URI.
                ArqXML.Load(XMLString);

                // Declaração Objeto de validação e assinatura
                SignedXml signedXml = new SignedXml(ArqXML);

                // Atribui chave ao certificado
                signedXml.SigningKey = X509Cert.PrivateKey;

                // Cria Referencia
                Reference reference = new Reference();

                // Pega o uri que deve ser assinada
                XmlAttributeCollection elemAtrib = ArqXML.GetElementsByTagName(RefUri).Item(0).Attributes;
                // Uses the first attribute of the first matching element, whatever its name. For
                // example, <InfRps Id="r1"> gives "#r1".
                reference.Uri = "#" + elemAtrib.Item(0).InnerXml;

                reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
                // This canonicalization keeps comments, unlike the other two signing methods.
                reference.AddTransform(new XmlDsigC14NWithCommentsTransform());

                XmlElement XmlPath = ArqXML.CreateElement("XPath");

                signedXml.AddReference(reference);

                // Cria uma nova KeyInfo
                KeyInfo keyInfo = new KeyInfo();

                // Armazena a chave publica em KeyValue
                keyInfo.AddClause(new KeyInfoX509Data(X509Cert));
                keyInfo.AddClause(new RSAKeyValue(Key));

                // Adiociona o KeyInfo a nossa Classe
                signedXml.KeyInfo = keyInfo;

                // Computa Assinatura XML a ser atribuída no Xml
                signedXml.ComputeSignature();
                // SignedInfo goes out under the prefix, so its value is signed again in that form.
                if (prefix.Length > 0) signedXml.Signature.SignatureValue = ValorPrefixado(signedXml, prefix, ArqXML.DocumentElement, X509Cert.PrivateKey);

                // Cria Elemento que ira armazenar a assinatura
                XmlElement xmlSignature;

                // Recebe elemento de assinatura ocmo XML
                xmlSignature = signedXml.GetXml();
                // An empty prefix leaves the signature in the default xmldsig namespace.
                if (prefix.Length > 0) SetPrefix(prefix, xmlSignature);

                // Adiciona Certificado na tag assinada
                ArqXML.GetElementsByTagName(plocalAssinatura).Item(0).AppendChild(ArqXML.ImportNode(xmlSignature, true));

                // Retorna o XML assinado
                return ArqXML;

            }
            catch (Exception caught)
            {
                // Callers that read InnerXml on the null result will throw.
                msgResultado = "Erro: Problema ao assinar com certificado digital" + caught.Message;
                return null;
            }
        }

        /// <summary>
        /// Changes Document in place and returns the same instance. The signature is appended to
        /// the root element.
        /// </summary>
        public static XmlDocument SignXml(XmlDocument Document, X509Certificate2 cert, string RefUri)
        {
            // assigning Signed XML Object.;
            SignedXml signedXml = new SignedXml(Document);

            // feeding Private Key of the certificate.;
            signedXml.SigningKey = cert.PrivateKey;

            // create Reference to the Signed XML Object.;
            Reference reference = new Reference();

            // get Uri which needs to be signed.;
            XmlAttributeCollection elemAtrib = Document.GetElementsByTagName(RefUri).Item(0).Attributes;
            reference.Uri = "#" + elemAtrib.Item(0).InnerXml;

            // true makes the enveloped transform keep comments.
            XmlDsigEnvelopedSignatureTransform env = new XmlDsigEnvelopedSignatureTransform(true);

            reference.AddTransform(env);
            //adding the canonicalized methods to the Transform.  
            XmlDsigC14NTransform canon = new XmlDsigC14NTransform();
            reference.AddTransform(canon);

            // Create Key Information.
            KeyInfo keyInfo = new KeyInfo();
            KeyInfoX509Data keyInfoCert = new KeyInfoX509Data(cert);

            // Pega a chave publica
            RSACryptoServiceProvider rsaKey = (RSACryptoServiceProvider)cert.PublicKey.Key;
            RSAKeyValue kval = new RSAKeyValue(rsaKey);

            //passing the public key to the KeyInfo Object.;
            keyInfo.AddClause(keyInfoCert);
            keyInfo.AddClause(kval);
            signedXml.KeyInfo = keyInfo;

            // Adding refrence to the SignedXml object.;
            signedXml.AddReference(reference);

            // computing Signature.;
            signedXml.ComputeSignature();

            XmlElement xmlDigitalSignature = signedXml.GetXml();

            XmlElement signature = signedXml.GetXml();
            SetPrefix("ds", signature);

            // inserting Signed node into the XmlDocument object.;
            Document.DocumentElement.AppendChild(Document.ImportNode(xmlDigitalSignature, true));

            return Document;
        }
    }
}
