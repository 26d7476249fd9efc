/*
 * Holds one Reg07 payment row as settable properties, with the operator data and the send status.
 */
using System;

namespace BancoDeDados.POCO
{
  public class Reg07
  {
    public int ID { get; set; }
    public string SerieImpressora { get; set; }
    public DateTime DataMovimentacao { get; set; }
    public int COO { get; set; }
    public int CCF { get; set; }
    public int GNF { get; set; }
    /// <summary>
    /// MeiosDePagamento is free text paired with a single ValorPago, so each row holds one payment
    /// entry.
    /// </summary>
    public string MeiosDePagamento { get; set; }
    public decimal ValorPago { get; set; }
    /// <summary>
    /// Cancelado defaults to '\0' when unset.
    /// </summary>
    public char Cancelado { get; set; }
    public int DigVerPaf { get; set; }
    public int NrECF { get; set; }
    public int OperadorId { get; set; }
    public string OperadorNome { get; set; }
    public string ChaveUnicaDeOperacaoDoOperadorAtivo { get; set; }
    public string Transmitido { get; set; }
  }
}
