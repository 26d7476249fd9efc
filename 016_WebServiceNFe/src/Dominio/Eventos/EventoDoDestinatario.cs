/*
 * Builds, signs and records the recipient's manifestation events on an NF-e. CriarXML writes one
 * envEvento holding a single evento for the access key, with the type code and description
 * supplied by the subclass. It hands the parsed document to
 * CertificadoDigitalServicos.AssinarDocumento with a reference to the infEvento's Id and returns
 * the signed result. SalvarEvento stores the subclass's ETipoEvento as the key's last event
 * through ManifestoNFeRepositorio. The other IEvento members expose the certificate serial, the
 * executable's folder, the company and the type code.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using WebServiceNFe.Dominio.Enum;
using WebServiceNFe.Interfaces;
using WebServiceNFe.Repositorio;
using WebServiceNFe.Servicos;

namespace WebServiceNFe.Dominio.Eventos
{
    /// <summary>
    /// Manifestação do destinatário (envEvento 1.00 para o Ambiente Nacional, cOrgao 91), assinada
    /// com o certificado da empresa. As classes filhas dão o tpEvento e a descrição.
    /// </summary>
    public abstract class EventoDoDestinatario : IEvento
    {
        protected readonly Empresa _empresa;
        protected readonly X509Certificate2 _certificadoDigital;
        protected readonly EAmiente _ambiente;
        protected readonly Banco _bancoDeDados;

        protected EventoDoDestinatario(Empresa empresa, X509Certificate2 certificadoDigital, EAmiente ambiente, Banco banco)
        {
            _empresa = empresa;
            _certificadoDigital = certificadoDigital;
            _ambiente = ambiente;
            _bancoDeDados = banco;
        }

        /// <summary>
        /// This event type code is written into both the Id and tpEvento. Each subclass's code
        /// should match the one NotaFiscalEletronica.CarregarCodigoDeEvento maps to the same
        /// ETipoEvento; otherwise a downloaded event and a sent one would record different codes.
        /// </summary>
        protected abstract string TipoDeEvento { get; }
        protected abstract string Descricao { get; }
        protected abstract ETipoEvento CodigoDoEvento { get; }

        public virtual XmlDocument CriarXML(string chave, string justificativa)
        {
            // The Id is ID, then the type, the key and the sequence number in two digits; the
            // trailing 01 matches nSeqEvento 1 below. For Ciência with a 44-digit key it is
            // ID210210, the key, then 01: 54 characters in all.
            string id = "ID" + TipoDeEvento + chave + "01";
            var sb = new StringBuilder();
            sb.Append("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
            sb.Append("<envEvento xmlns=\"http://www.portalfiscal.inf.br/nfe\" versao=\"1.00\">");
            // idLote is the local clock to the millisecond, 15 digits long, so two batches built
            // in the same millisecond get the same number.
            sb.Append("<idLote>" + DateTime.Now.ToString("yyMMddHHmmssfff") + "</idLote>");
            sb.Append("<evento versao=\"1.00\">");
            sb.Append("<infEvento Id=\"" + id + "\">");
            sb.Append("<cOrgao>91</cOrgao>");
            sb.Append("<tpAmb>" + ((int)_ambiente).ToString() + "</tpAmb>");
            sb.Append("<CNPJ>" + _empresa.Cnpj + "</CNPJ>");
            sb.Append("<chNFe>" + chave + "</chNFe>");
            // zzz writes the local UTC offset with a colon, for example -03:00.
            sb.Append("<dhEvento>" + DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz") + "</dhEvento>");
            sb.Append("<tpEvento>" + TipoDeEvento + "</tpEvento>");
            sb.Append("<nSeqEvento>1</nSeqEvento>");
            sb.Append("<verEvento>1.00</verEvento>");
            sb.Append("<detEvento versao=\"1.00\">");
            sb.Append("<descEvento>" + Descricao + "</descEvento>");
            // xJust is left out when the text is null or empty. Otherwise <, >, &, quotes and
            // apostrophes are escaped before the text is concatenated.
            if (!string.IsNullOrEmpty(justificativa))
                sb.Append("<xJust>" + System.Security.SecurityElement.Escape(justificativa) + "</xJust>");
            sb.Append("</detEvento>");
            sb.Append("</infEvento>");
            sb.Append("</evento>");
            sb.Append("</envEvento>");

            var xml = new XmlDocument();
            xml.LoadXml(sb.ToString());
            // The reference is the Id with a leading #, so it names the infEvento element built
            // above.
            return CertificadoDigitalServicos.AssinarDocumento(_certificadoDigital, xml, "#" + id);
        }

        public string ObterSerieDoCertificadoDigital() => _certificadoDigital.SerialNumber;

        public string ObterCaminhoParaSalvar() => Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

        public Empresa ObterEmpresaSelecionada() => _empresa;

        public void SalvarEvento(string chave)
        {
            new ManifestoNFeRepositorio(_bancoDeDados, _empresa).SalvarEventoUltimoEvento(chave, CodigoDoEvento);
        }

        public string ObterTipoDeEvento() => TipoDeEvento;
    }

    public class CienciaDaOperacao : EventoDoDestinatario
    {
        public CienciaDaOperacao(Empresa empresa, X509Certificate2 certificadoDigital, EAmiente ambiente, Banco banco) : base(empresa, certificadoDigital, ambiente, banco) { }
        protected override string TipoDeEvento => "210210";
        protected override string Descricao => "Ciencia da Operacao";
        protected override ETipoEvento CodigoDoEvento => ETipoEvento.CienciaDaOperacaoPeloDestinatario;
    }

    public class ConfirmacaoDeOperacaoPeloDestinatario : EventoDoDestinatario
    {
        public ConfirmacaoDeOperacaoPeloDestinatario(Empresa empresa, X509Certificate2 certificadoDigital, EAmiente ambiente, Banco banco) : base(empresa, certificadoDigital, ambiente, banco) { }
        protected override string TipoDeEvento => "210200";
        protected override string Descricao => "Confirmacao da Operacao";
        protected override ETipoEvento CodigoDoEvento => ETipoEvento.ConfirmacaoDeOperacaoPeloDestinatario;
    }

    public class OperacaoNaoRealizada : EventoDoDestinatario
    {
        public OperacaoNaoRealizada(Empresa empresa, X509Certificate2 certificadoDigital, EAmiente ambiente, Banco banco) : base(empresa, certificadoDigital, ambiente, banco) { }
        protected override string TipoDeEvento => "210240";
        protected override string Descricao => "Operacao nao Realizada";
        protected override ETipoEvento CodigoDoEvento => ETipoEvento.OperacaoNaoRealizada;
    }
}
