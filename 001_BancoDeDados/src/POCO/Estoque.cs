/*
 * Builds one Estoque per XML node, taking DataReferencia as raw text. Unlike ECF, it parses the
 * Pendencias child for every node. So a node without a Pendencias element makes the indexer return
 * null, and the call throws.
 */
using System.Collections.Generic;
using System.Xml;

namespace BancoDeDados.POCO
{
  public class Estoque
  {
    public string DataReferencia { get; set; }

     public List<Pendencia> Pendencias { get; private set; }

    public static List<Estoque> PendenciaEstoque(XmlNodeList xml)
    {
      List<Estoque> estoque = new List<Estoque>();
      for (int i= 0; i < xml.Count; i++)
      {
        Estoque estq = new Estoque
        {
          DataReferencia = xml[i]["DataReferencia"].InnerText,
          Pendencias = Pendencia.PendenciaLista(xml[i]["Pendencias"].ChildNodes)
        };
        estoque.Add(estq);
      }
      return estoque;
    }
  }
}
