/*
 * Holds one record of a sent XML with its protocol and processing result.
 */
using System;

namespace BancoDeDados.POCO
{
  public class RetornoEnvioXML
  {
    public int Id {get;set;}
    public string Xml {get;set;}
    public DateTime DataReferencia { get ; set; }
    public string Protocolo {get;set;}
    /// <summary>
    /// The send date and the send time are stored as two separate DateTime values.
    /// </summary>
    public DateTime DataEnvioXml {get;set;}
    public DateTime HoraEnvioXml {get;set;}
    public int SituacaoProcessamentoCodigo {get;set;}
    public string Mensagem {get;set;}
  }
}
