using System.Security.Cryptography.X509Certificates;
using System.Xml;

namespace NFSE.Controllers.Betha.AssinaturaDigital
{
    /// <summary>
    /// Signing for Betha's lot sending and cancellation: the AssDigConsultaLote signing, also
    /// taking a document already loaded.
    /// </summary>
    public class AssDigRecepLote : AssDigConsultaLote
    {
        /// <summary>
        /// Signs the loaded document as AplicaAssinatura signs a file: RefUri is the element
        /// signed, RefUriMaster receives the signature, a non-empty RefUriSlave a second copy.
        /// </summary>
        public XmlDocument AplicaAssinatura(XmlDocument XMLDoc, string RefUriSlave, string RefUri, X509Certificate2 X509Cert, string RefUriMaster)
        {
            return AplicaAssinatura(XMLDoc.OuterXml, RefUri, X509Cert, RefUriMaster, RefUriSlave);
        }
    }
}
