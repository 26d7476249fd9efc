/*
 * Holds one Reg06 row as settable properties: the counters, the operation code and the barcode.
 */
using System;

namespace BancoDeDados.POCO
{
  public class Reg06
  {
    public int ID { get; set; }
    public string SerieImpressora { get; set; }
    public DateTime DataMovimentacao { get; set; }
    public int COO { get; set; }
    public int GNF { get; set; }
    public int GRG { get; set; }
    public int CDC { get; set; }
    public string CodigoOperacao { get; set; }
    public int DigVerPaf { get; set; }
    public int NrECF { get; set; }
    /// <summary>
    /// CodigoDeBarras is a string, so its leading zeros are kept.
    /// </summary>
    public string CodigoDeBarras { get; set; }
    public string Transmitido { get; set; }
  }
}
