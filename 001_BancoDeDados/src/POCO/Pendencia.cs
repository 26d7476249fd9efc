/*
 * Converts each XML node into a Pendencia, reading the Codigo, Descricao and Quantidade child
 * elements by name. It returns an empty list when the node list is empty.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace BancoDeDados.POCO
{
  public class Pendencia
  {
    public string Codigo {get;set;}
    /// <summary>
    /// The property is spelled Descriao, but it is filled from the XML element named Descricao.
    /// </summary>
    public string Descriao {get;set;}
    public int Quantidade {get; set;}

    public static List<Pendencia> PendenciaLista(XmlNodeList xml)
    {
      List<Pendencia> pendencia = new List<Pendencia>();
      for (int i = 0; i< xml.Count; i++)
      {
        Pendencia pend = new Pendencia
        {
          Codigo = xml[i]["Codigo"].InnerText,
          Descriao = xml[i]["Descricao"].InnerText,
          Quantidade = Convert.ToInt16(xml[i]["Quantidade"].InnerText)
        };

        pendencia.Add(pend);
      }
      return pendencia;
    }
  }
}
