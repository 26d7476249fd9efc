/*
 * Signs XML documents with XML-DSig using an X.509 certificate from the current user's personal
 * store. BuscaNome picks a time-valid signing certificate, either from a selection dialog or by
 * subject name. AplicaAssinatura finds the given certificate again in that store, checks that the
 * target element is unique, signs it and appends the signature under one or two other elements,
 * keeping the result in XMLDoc and the outcome text in msgResultado. XMLAssinatura signs with the
 * given certificate directly and leaves msgResultado unchanged on success. Both signing methods
 * return null on failure instead of throwing.
 */
using System;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel.Security;
using System.Xml;
using System.Security.Cryptography.Xml;

namespace NFSE.Controllers.Betha.AssinaturaDigital
{
    public class AssDigConsultaLote
    {
        #region Atributos
        /// <summary>
        /// Holds the document from the last successful AplicaAssinatura; it stays null until such a
        /// call, so reading XMLStringAssinado before then throws a NullReferenceException.
        /// </summary>
        private XmlDocument XMLDoc;

        /// <summary>
        /// Outcome text of the last signing call: AplicaAssinatura sets it to the success message
        /// on entry, and each failure path in either signing method overwrites it.
        /// </summary>
        private string msgResultado;

        public XmlDocument XMLDocAssinado
        {
            get { return XMLDoc; }
        }

        public string XMLStringAssinado
        {
            get { return XMLDoc.OuterXml; }
        }

        public string mensagemResultado
        {
            get { return msgResultado; }
        }
        #endregion

        /// <summary>
        /// Returns a certificate from the CurrentUser "MY" store that is valid now and allows
        /// digital signatures. An empty Nome opens a single-selection dialog, and any other value
        /// must match a subject distinguished name. When nothing is chosen or matched, an empty
        /// certificate object is returned rather than null. Exceptions are written to the console,
        /// not thrown.
        /// </summary>
        public X509Certificate2 BuscaNome(string Nome)
        {
            X509Certificate2 _X509Cert = new X509Certificate2();

            try
            {
                X509Store store = new X509Store("MY", StoreLocation.CurrentUser);
                store.Open(OpenFlags.OpenExistingOnly);

                X509Certificate2Collection col = store.Certificates;
                // The filters narrow in order: first to certificates valid at the current time,
                // then to those whose key usage includes digital signature. The false argument
                // keeps certificates whose chain does not validate.
                X509Certificate2Collection fcollection = col.Find(X509FindType.FindByTimeValid, DateTime.Now, false);
                X509Certificate2Collection scollection = fcollection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, false);

                if (Nome == "")
                {

                    X509Certificate2Collection collection = X509Certificate2UI.SelectFromCollection(scollection, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection);
                    if (collection.Count == 0)
                    {
                        _X509Cert.Reset();
                        Console.WriteLine("Nenhum certificado escolhido", "Atenção");
                    }
                    else
                    {
                        _X509Cert = collection[0];
                    }
                }
                else
                {
                    // Matching is against the full subject distinguished name, the same form as
                    // X509Certificate2.Subject; when several certificates match, only the first is
                    // used.
                    X509Certificate2Collection collection = scollection.Find(X509FindType.FindBySubjectDistinguishedName, Nome, false);
                    if (collection.Count == 0)
                    {
                        Console.WriteLine("Nenhum certificado válido foi encontrado com o nome informado: " + Nome, "Atenção");
                        _X509Cert.Reset();
                    }
                    else
                    {
                        _X509Cert = collection[0];
                    }
                }
                store.Close();

                return _X509Cert;
            }
            catch (Exception exception)
            {
                Console.WriteLine(exception.Message);
                return _X509Cert;
            }
        }

        /// <summary>
        /// XMLString is a file path or URI, or the XML text itself when it starts with "<".
        /// RefUri names the element to sign, RefUriMaster receives the signature, and a non-empty
        /// RefUriSlave receives a second copy.
        /// </summary>
        public XmlDocument AplicaAssinatura(string XMLString, string RefUri, X509Certificate2 X509Cert, string RefUriMaster, string RefUriSlave)
        {
            int erro = 0;
            // The success text is set first, so only the path that reaches the return inside the
            // signing block keeps it.
            msgResultado = "Assinatura realizada com sucesso";

            try
            {
                string vCertSubjectName = "";

                // Only the subject is taken from the argument. The certificate actually used is
                // the first store entry with that subject, so the signing certificate must be
                // installed in the current user's personal store.
                if (X509Cert != null)
                {
                    vCertSubjectName = X509Cert.Subject.ToString();
                }

                X509Certificate2 _X509Cert = new X509Certificate2();

                X509Store store = new X509Store("MY", StoreLocation.CurrentUser);
                store.Open(OpenFlags.OpenExistingOnly);

                X509Certificate2Collection col = store.Certificates;
                X509Certificate2Collection collection = col.Find(X509FindType.FindBySubjectDistinguishedName, vCertSubjectName, false);
                if (collection.Count == 0)
                {
                    erro = 2;
                    msgResultado = "Problemas no certificado digital";
                }
                else
                {
                    _X509Cert = collection[0];
                    string tipoAssinatura = _X509Cert.GetKeyAlgorithm().ToString();

                    XmlDocument XmlDoc = new XmlDocument();
                    XmlDoc.PreserveWhitespace = false;

                    try
                    {
                        // Text that starts with "<" after leading whitespace is parsed as XML;
                        // anything else is handed to Load as a path or URI.
                        if (XMLString.TrimStart().StartsWith("<")) XmlDoc.LoadXml(XMLString); else XmlDoc.Load(XMLString);

                        // The target element must occur exactly once by tag name. Zero or several
                        // matches set a message and fall through to the final return null.
                        int qtdeRefUri = XmlDoc.GetElementsByTagName(RefUri).Count;
                        if (qtdeRefUri == 0)
                        {
                            erro = 4;
                            msgResultado = "A tag de assinatura " + RefUri.Trim() + " inexiste";
                        }
                        else
                        {
                            if (qtdeRefUri > 1)
                            {
                                erro = 5;
                                msgResultado = "A tag de assinatura " + RefUri.Trim() + " não é unica";
                            }
                            else
                            {
                                try
                                {
                                    SignedXml signedXml = new SignedXml(XmlDoc);
                                    signedXml.SigningKey = _X509Cert.PrivateKey;
                                    Reference reference = new Reference();

                                    // The reference points at the target's Id attribute, so
                                    // Id="rps1" gives "#rps1". Other attributes on the element are
                                    // ignored.
                                    XmlAttributeCollection _Uri = XmlDoc.GetElementsByTagName(RefUri).Item(0).Attributes;
                                    foreach (System.Xml.XmlAttribute _atributo in _Uri)
                                    {
                                        if (_atributo.Name == "Id")
                                        {
                                            reference.Uri = "#" + _atributo.InnerText;
                                        }
                                    }

                                    // The enveloped transform leaves the Signature element out of
                                    // the digest, which lets the signature sit inside the content
                                    // it signs. Canonicalization is applied after it.
                                    XmlDsigEnvelopedSignatureTransform env = new XmlDsigEnvelopedSignatureTransform();
                                    reference.AddTransform(env);

                                    XmlDsigC14NTransform c14 = new XmlDsigC14NTransform();
                                    reference.AddTransform(c14);

                                    signedXml.AddReference(reference);

                                    // Coloar a chave publica no signaute
                                    KeyInfo keyInfo = new KeyInfo();
                                    // Embedding the certificate in KeyInfo lets a verifier read
                                    // the public key from the signature itself.
                                    keyInfo.AddClause(new KeyInfoX509Data(_X509Cert));
                                    signedXml.KeyInfo = keyInfo;
                                    // The reference and the key must be set before this call.
                                    // GetXml afterwards returns the finished Signature element,
                                    // which belongs to a different document, hence the ImportNode
                                    // below.
                                    signedXml.ComputeSignature();
                                    // pegar o xml do signature
                                    XmlElement xmlDigitalSignature = signedXml.GetXml();

                                    // The Signature goes under the first RefUriMaster element. If
                                    // that element is missing, Item(0) is null and the resulting
                                    // exception is reported as a signing error.
                                    XmlDoc.GetElementsByTagName(RefUriMaster).Item(0).AppendChild(XmlDoc.ImportNode(xmlDigitalSignature, true));

                                    // A separate ImportNode gives the second element its own copy,
                                    // because one node can have only one parent.
                                    if (!RefUriSlave.Equals(""))
                                        XmlDoc.GetElementsByTagName(RefUriSlave).Item(0).AppendChild(XmlDoc.ImportNode(xmlDigitalSignature, true));

                                    // The signed document is kept in XMLDoc for XMLDocAssinado and
                                    // XMLStringAssinado, and it is also returned.
                                    XMLDoc = new XmlDocument();
                                    XMLDoc.PreserveWhitespace = false;
                                    XMLDoc = XmlDoc;
                                    return XMLDoc;

                                }
                                catch (Exception caught)
                                {
                                    erro = 7;
                                    msgResultado = "Erro: Ao assinar o documento - " + caught.Message;
                                }
                            }
                        }
                    }
                    catch (Exception caught)
                    {
                        erro = 3;
                        msgResultado = "Erro: XML mal formado - " + caught.Message;
                    }

                }
            }
            catch (Exception caught)
            {
                // Reached for failures outside the parsing block, such as opening or searching the
                // certificate store.
                erro = 1;
                msgResultado = "Erro: Problema ao acessar o certificado digital" + caught.Message;
            }
            // Every failure path ends here. Only successful signing returns a document, and
            // callers read mensagemResultado for the reason.
            return null;
        }
        /// <summary>
        /// Signs with X509Cert as given, with no store lookup and no uniqueness check. The first
        /// RefUri element is referenced, and the Signature is appended to the first
        /// plocalAssinatura element. Any exception returns null with the reason in msgResultado.
        /// </summary>
        public XmlDocument XMLAssinatura(string XMLString, string RefUri, X509Certificate2 X509Cert, string plocalAssinatura)
        {

            try
            {
                XmlDocument XmlDoc = new XmlDocument();
                if (XMLString.TrimStart().StartsWith("<")) XmlDoc.LoadXml(XMLString); else XmlDoc.Load(XMLString);

                SignedXml signedXml = new SignedXml(XmlDoc);
                // X509Cert must carry an accessible private key; a null certificate throws here
                // and ends in the catch.
                signedXml.SigningKey = X509Cert.PrivateKey;
                Reference reference = new Reference();

                //busa elemento uri pelo que foi passado em RefUri
                XmlAttributeCollection _Uri = XmlDoc.GetElementsByTagName(RefUri).Item(0).Attributes;

                // Uses whichever attribute comes first on the element, not necessarily Id; for
                // example, <LoteRps Id='7'> gives "#7". An element with no attributes makes
                // Item(0) null, which throws and is caught.
                reference.Uri = "#" + _Uri.Item(0).InnerXml;


                // This is the same enveloped-then-C14N chain as in AplicaAssinatura, so both
                // methods build signatures with the same structure.
                XmlDsigEnvelopedSignatureTransform env = new XmlDsigEnvelopedSignatureTransform();
                reference.AddTransform(env);

                XmlDsigC14NTransform c14 = new XmlDsigC14NTransform();
                reference.AddTransform(c14);



                signedXml.AddReference(reference);

                // Coloar a chave publica no signaute
                KeyInfo keyInfo = new KeyInfo();
                keyInfo.AddClause(new KeyInfoX509Data(X509Cert));
                signedXml.KeyInfo = keyInfo;

                signedXml.ComputeSignature();

                // pegar o xml do signature



                XmlDoc.GetElementsByTagName(plocalAssinatura).Item(0).AppendChild(XmlDoc.ImportNode(signedXml.GetXml(), true));

                // The caller gets the modified input document; it is not stored in XMLDoc.
                return XmlDoc;
            }

            catch (Exception caught)
            {
                msgResultado = "Erro: Problema ao assinar com certificado digital" + caught.Message;
                return null;
            }
        }
    }
}
