/*
 * Parses an XML string and fills both lists. Reducoes comes from the Ecf children of the first
 * ReducoesZ element, and Estoques from the Estoque children of the first Estoques element.
 */
using System.Collections.Generic;
using System.Xml;

namespace BancoDeDados.POCO
{
  public class PendenciasContribuinte
  {
    public List<ECF> Reducoes { get; set; }
    public List<Estoque> Estoques { get; set; }

    public static PendenciasContribuinte PendenciasLista(string arquivoXML)
    {
      XmlDocument xmlDoc = new XmlDocument();
      PendenciasContribuinte pendencia = new PendenciasContribuinte();
      // LoadXml throws XmlException on malformed text, before any list is assigned.
      xmlDoc.LoadXml(arquivoXML);
      // Item(0) returns null when no ReducoesZ element exists, and SelectNodes then throws. The
      // same applies to Estoques on the next line.
      pendencia.Reducoes = ECF.PendenciaECF(xmlDoc.GetElementsByTagName("ReducoesZ").Item(0).SelectNodes("Ecf"));
      pendencia.Estoques = Estoque.PendenciaEstoque(xmlDoc.GetElementsByTagName("Estoques").Item(0).SelectNodes("Estoque"));
      return pendencia;
    }

  }
}
