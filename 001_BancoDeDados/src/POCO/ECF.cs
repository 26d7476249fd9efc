/*
 * Turns a list of XML nodes into ECF objects, reading each field from the child element with the
 * matching name. The Pendencias list is parsed from a node's Pendencias child only when
 * QuantidadePendencias is above zero. Otherwise it stays null.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace BancoDeDados.POCO
{
  public class ECF
  {
    public string NumeroFabricacaoEcf { get; set; }
    public int SituacaoPafCodigo { get; set; }
    public string SituacaoPafEcfDecricao { get; set; }
    public int QuantidadePendencias { get; set; }

    public List<Pendencia> Pendencias { get; private set; }

    public static List<ECF> PendenciaECF(XmlNodeList xml)
    {
      List<ECF> ecf = new List<ECF>();
      for (int i = 0; i < xml.Count; i++)
      {
        ECF ef = new ECF
        {
          NumeroFabricacaoEcf = xml[i]["NumeroFabricacaoEcf"].InnerText,
          SituacaoPafCodigo = Convert.ToInt16(xml[i]["SituacaoPafEcfCodigo"].InnerText),
          SituacaoPafEcfDecricao = xml[i]["SituacaoPafEcfDescricao"].InnerText,
          QuantidadePendencias = Convert.ToInt16(xml[i]["QuantidadePendencias"].InnerText)
        };
        // The guard means a node with zero pendencies needs no Pendencias child. Callers must
        // allow for Pendencias being null.
        if(ef.QuantidadePendencias > 0)
        {
          ef.Pendencias = Pendencia.PendenciaLista(xml[i]["Pendencias"].ChildNodes);
        }
        ecf.Add(ef);
      }
      return ecf;
    }
  }
}
