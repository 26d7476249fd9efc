/*
 * Holds one Reg04 document header as settable properties: counters, totals, customer, operator and
 * the NFC-e key and signed XML.
 */
using System;

namespace BancoDeDados.POCO
{
  public class Reg04
  {
    public int ID { get; set; }
    public string SerieImpressora { get; set; }
    public DateTime DataMovimentacao { get; set; }
    public int CCF { get; set; }
    public int COO { get; set; }
    public decimal SubTotalDoc { get; set; }
    public decimal Desconto { get; set; }
    public decimal Acrescimo { get; set; }
    public decimal ValorTotalAliq { get; set; }
    /// <summary>
    /// Cancelado is a char, so an unset row holds '\0' rather than a readable flag.
    /// </summary>
    public char Cancelado { get; set; }
    public string NomeCliente { get; set; }
    public string CnpjCpf { get; set; }
    public int DigVerPaf { get; set; }
    public int NrECF { get; set; }
    public int OperadorId { get; set; }
    public string OperadorNome { get; set; }
    public string ChaveUnicaDeOperacaoDoOperadorAtivo { get; set; }
    public string ChaveAcesso { get; set; }
    /// <summary>
    /// Keeps the signed XML as one string, which can be large. ChaveAcesso above is stored
    /// separately, so a reader does not need to parse the XML to get it.
    /// </summary>
    public string XmlNfceAssinada { get; set; }
    public string Transmitido { get; set; }
  }
}
