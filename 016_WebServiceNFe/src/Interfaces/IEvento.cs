using System.Xml;
using WebServiceNFe.Dominio;

namespace WebServiceNFe.Interfaces
{
    /// <summary>
    /// Evento do destinatário enviado por EventoServicos ao webservice de recepção de eventos.
    /// </summary>
    public interface IEvento
    {
        XmlDocument CriarXML(string chave, string justificativa);
        string ObterSerieDoCertificadoDigital();
        string ObterCaminhoParaSalvar();
        Empresa ObterEmpresaSelecionada();
        void SalvarEvento(string chave);
        string ObterTipoDeEvento();
    }
}
