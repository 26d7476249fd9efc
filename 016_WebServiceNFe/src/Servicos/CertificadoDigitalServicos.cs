/*
 * Adds an enveloped XML-DSig signature to an XML document, signed with the certificate's private
 * key and carrying the certificate in KeyInfo, then returns the same document instance with the
 * Signature element appended.
 */
using System.Security.Cryptography;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;

namespace WebServiceNFe.Servicos {
    public static class CertificadoDigitalServicos {

        public static XmlDocument AssinarDocumento(X509Certificate2 certificadoDigital, XmlDocument arquivoXML, string uri) {

            var _signXml = new SignedXml(arquivoXML);
            _signXml.SigningKey = certificadoDigital.PrivateKey;

            var reference = new Reference();
            reference.Uri = uri;

            // The enveloped transform leaves the signature out of its own digest, which lets the
            // signature sit inside the document it signs.
            reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
            reference.AddTransform(new XmlDsigC14NTransform());

            _signXml.AddReference(reference);

            var keyInfo = new KeyInfo();
            keyInfo.AddClause(new KeyInfoX509Data(certificadoDigital));
            _signXml.KeyInfo = keyInfo;
            _signXml.ComputeSignature();

            // Assumes the document's second node (the root when an XML declaration comes first)
            // has at least two children; the signature is appended under the second one.
            arquivoXML.ChildNodes[1].ChildNodes[1].AppendChild(arquivoXML.ImportNode(_signXml.GetXml(), true));
            return arquivoXML;
        }
        
    }
}
