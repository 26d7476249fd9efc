/*
 * Builds the distDFeInt request that asks the national DF-e distribution for the single document
 * with a given NSU, on behalf of the company's CNPJ in the chosen environment. The document comes
 * back parsed but not signed.
 */
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using WebServiceNFe.Dominio.Enum;
using WebServiceNFe.Repositorio;

namespace WebServiceNFe.Dominio.Eventos
{
    /// <summary>
    /// Pedido distDFeInt de um único documento pelo seu NSU (consNSU).
    /// </summary>
    public class ConsultaPorNSU
    {
        private readonly Empresa _empresa;
        private readonly X509Certificate2 _certificadoDigital;
        private readonly EAmiente _ambiente;
        private readonly Banco _bancoDeDados;

        public ConsultaPorNSU(Empresa empresa, X509Certificate2 certificadoDigital, EAmiente ambiente, Banco banco)
        {
            _empresa = empresa;
            _certificadoDigital = certificadoDigital;
            _ambiente = ambiente;
            _bancoDeDados = banco;
        }

        public XmlDocument CriarXML(long nsu, string justificativa)
        {
            var sb = new StringBuilder();
            sb.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
            sb.Append("<distDFeInt xmlns=\"http://www.portalfiscal.inf.br/nfe\" versao=\"1.01\">");
            // tpAmb is the enum's integer: 1 for production, 2 for homologation.
            sb.Append("<tpAmb>" + ((int)_ambiente).ToString() + "</tpAmb>");
            sb.Append("<CNPJ>" + _empresa.Cnpj + "</CNPJ>");
            sb.Append("<consNSU>");
            // The NSU goes as 15 digits with leading zeros, so 1234 becomes 000000000001234.
            sb.Append("<NSU>" + nsu.ToString("000000000000000") + "</NSU>");
            sb.Append("</consNSU>");
            sb.Append("</distDFeInt>");

            var xml = new XmlDocument();
            xml.LoadXml(sb.ToString());
            return xml;
        }
    }
}
