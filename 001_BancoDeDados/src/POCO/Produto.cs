/*
 * Holds one product's identification, tax classification, quantities and purchase values as
 * settable properties.
 */
namespace BancoDeDados.POCO
{
  public class Produto
  {
    /// <summary>
    /// The internal code is an int, while the manufacturer and own codes below are strings, so
    /// those may hold leading zeros or letters.
    /// </summary>
    public int Codigoint { get; set; }
    public string CodFabr { get; set; }
    public string Descricao { get; set; }
    public string CodigoCEST { get; set; }
    public string CodigoNCM { get; set; }
    public string CodigoProprio { get; set; }
    public decimal Quantidade { get; set; }
    public decimal QuantidadeTotalAquisicao { get; set; }
    public string Unidade { get; set; }
    public decimal ValorUnitario { get; set; }
    public decimal ValorTotalAquisicao { get; set; }
    public decimal ValorTotalICMSDebitoFornecedor { get; set; }
    public decimal ValorBaseCalculoICMSST { get; set; }
    public decimal ValorTotalICMSST { get; set; }
    public string SituacaoTributaria { get; set; }
    public decimal Aliquota { get; set; }
    /// <summary>
    /// Defaults to false when unset.
    /// </summary>
    public bool IsArredondado { get; set; }
    /// <summary>
    /// IPPT is a string here, while Reg05 keeps IPPT as a single char, so moving the value between
    /// them needs a conversion.
    /// </summary>
    public string IPPT { get; set; }
    public string CST2 { get; set; }
  }
}
