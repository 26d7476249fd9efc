/*
 * Holds one partial-totalizer amount per printer, date and CRZ.
 */
using System;

namespace BancoDeDados.POCO
{
  public class Reg03
  {
    public string SerieImpressora { get; set; }
    public DateTime DataMovimentacao { get; set; }
    public int CRZ { get; set; }
    public string TotalizadorParcial { get; set; }
    public decimal ValorAcumulado { get; set; }
    public int DigVerPaf { get; set; }
    public int NrECF { get; set; }

    public Reg03()
    {

    }
    /// <summary>
    /// Sets only TotalizadorParcial. The other fields keep their defaults: null, DateTime.MinValue
    /// and 0.
    /// </summary>
    public Reg03(string totalizadorParcial)
    {
      TotalizadorParcial = totalizadorParcial;
    }
  }
}
