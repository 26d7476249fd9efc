/*
 * Holds one Reg02 row as settable properties: counters, dates, daily totals and the send and
 * processing status fields.
 */
using System;

namespace BancoDeDados.POCO
{
  public class Reg02
  {
    public int ID { get; set; }
    public string SerieImpressora { get; set; }
    public int CRZ { get; set; }
    public int COO { get; set; }
    public int CRO { get; set; }
    public DateTime DataMovimentacao { get; set; }
    public DateTime DataEmissao { get; set; }
    public decimal VendaBrutaDiaria { get; set; }
    /// <summary>
    /// COOIni and COOFin give the first and last COO values of the range that the row covers.
    /// </summary>
    public int COOIni { get; set; }
    public int COOFin { get; set; }
    public decimal GTAtual { get; set; }
    public int DigVerPaf { get; set; }
    public int NrECF { get; set; }
    public string Transmitido { get; set; }
    public string Saida { get; set; }
    public string Protocolo { get; set; }
    /// <summary>
    /// DataEnvio is not nullable, so a row that has not been sent keeps DateTime.MinValue unless it
    /// is set.
    /// </summary>
    public DateTime DataEnvio { get; set; }
    /// <summary>
    /// This field, Protocolo and Mensagem carry the same three values that
    /// IBancoExtensao.Protocolo_Consulta takes as parameters.
    /// </summary>
    public int SituacaoProcessamentoCodigo { get; set; }
    public string Mensagem { get; set; }
  }
}
