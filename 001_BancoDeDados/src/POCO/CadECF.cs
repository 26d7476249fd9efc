/*
 * Holds one device registration as settable properties, with no behaviour of its own.
 */
using System;

namespace BancoDeDados.POCO
{
  public class CadECF
  {
    public string Fabricante { get; set; }
    public string Modelo { get; set; }
    public string Serie { get; set; }
    public string TipoECF { get; set; }
    public string MfAdicional { get; set; }
    public int NrPropr { get; set; }
    public string VersaoSB { get; set; }
    /// <summary>
    /// Keeps the date and the time together in one DateTime, as the combined name suggests; the
    /// same holds for the two DateTime fields below.
    /// </summary>
    public DateTime DataInstSBHoraInstSB { get; set; }
    public DateTime DataCadECFHoraCadECF { get; set; }
    public string CNPJUsuario { get; set; }
    public string InscEst { get; set; }
    public string PrefixoArquivo { get; set; }
    /// <summary>
    /// CRO is decimal here, while Reg02 holds CRO as int, so copying between them needs a
    /// conversion.
    /// </summary>
    public decimal CRO { get; set; }
    public int NrECF { get; set; }
    public DateTime DataestanterHoraestanter { get; set; }
    public int Digverpaf { get; set; }
  }
}
