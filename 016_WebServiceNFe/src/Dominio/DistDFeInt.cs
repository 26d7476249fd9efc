/*
 * Maps the XML response of the distribution query into objects. DistDFeInt holds the status code,
 * reason, NSU bounds and an optional batch. Each docZip item in that batch carries a schema name,
 * an NSU and base64 gzip content. ObterArquivoXMLDescompactado turns one item's content into a
 * parsed XmlDocument.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace WebServiceNFe.Dominio
{
    [XmlRoot("docZip")]
    public class DocZip
    {
        [XmlAttribute("schema")]
        public string Schema { get; set; }

        [XmlAttribute("NSU")]
        public int NSU { get; set; }

        [XmlText]
        public string Arquivo { get; set; }

        private XmlDocument ConverteStringParaXML(string retorno)
        {
            var XML = new XmlDocument();
            XML.LoadXml(retorno);
            return XML;
        }

        /// <summary>
        /// Decodes Arquivo from base64, gunzips it, reads the whole stream as text and then parses
        /// it. A null or non-base64 Arquivo, bytes that are not gzip, or malformed XML throw
        /// instead of returning a value. The three nested usings close the reader, the gzip stream
        /// and the memory stream once the string has been read.
        /// </summary>
        public XmlDocument ObterArquivoXMLDescompactado()
        {
            byte[] byteBuffer = System.Convert.FromBase64String(Arquivo);
            using (var compressedStream = new System.IO.MemoryStream(byteBuffer))
            {
                using (var unzippedStream = new System.IO.Compression.GZipStream(compressedStream, System.IO.Compression.CompressionMode.Decompress))
                {
                    using (System.IO.StreamReader sr = new System.IO.StreamReader(unzippedStream))
                    {
                        return ConverteStringParaXML(sr.ReadToEnd());
                    }
                }
            }
        }
    }

    [XmlRoot("loteDistDFeInt")]
    public class LoteDistDFeInt
    {
        [XmlElement("docZip")]
        public List<DocZip> DocZip { get; set; }
    }

    [XmlRoot("retDistDFeInt")]
    public class DistDFeInt
    {
        [XmlElement("tpAmb")]
        public int TipoAmbiente { get; set; }

        [XmlElement("verAplic")]
        public string VersaoDoAplicativo { get; set; }

        [XmlElement("cStat")]
        public int CodigoDeEstado { get; set; }

        [XmlElement("xMotivo")]
        public string Motivo { get; set; }

        [XmlElement("dhResp")]
        public string DataDeResposta { get; set; }

        [XmlElement("ultNSU")]
        public int UltimoNSU { get; set; }

        [XmlElement("maxNSU")]
        public int MaximoNSU { get; set; }

        /// <summary>
        /// Null when the response carries no docZip batch, which the services check before
        /// iterating.
        /// </summary>
        [XmlElement("loteDistDFeInt")]
        public LoteDistDFeInt loteDistDFeInt { get; set; }
    }
}
