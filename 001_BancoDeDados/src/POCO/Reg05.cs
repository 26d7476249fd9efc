/*
 * Holds one Reg05 item line as settable properties: the product, quantity and price, the tax
 * codes, PIS and COFINS values, discounts, and the cancellation data.
 */
using System;

namespace BancoDeDados.POCO
{
  public class Reg05
  {
    public int ID { get; set; }
    public string SerieImpressora { get; set; }
    public DateTime DataMovimentacao { get; set; }
    public int COO { get; set; }
    public int CCF { get; set; }
    public int NumeroItem { get; set; }
    public string CodigoProduto { get; set; }
    public string Descricao { get; set; }
    public decimal Quantidade { get; set; }
    public string Unidade { get; set; }
    public decimal ValorUnitario { get; set; }
    /// <summary>
    /// ValortotalLiquido is kept separately from Quantidade and ValorUnitario, so it is stored
    /// rather than worked out from them by this class.
    /// </summary>
    public decimal ValortotalLiquido { get; set; }
    /// <summary>
    /// TxICMS is text. The rows are grouped by this field through Reg05_SelecaoRegistroTX_ICMS and
    /// changed through Reg05_Atualiza_ICMS.
    /// </summary>
    public string TxICMS { get; set; }
    /// <summary>
    /// These three flags are single chars, and each defaults to '\0' when unset.
    /// </summary>
    public char IAT { get; set; }
    public char IPPT { get; set; }
    public char Cancelado { get; set; }
    public string CST { get; set; }
    public string CFOP { get; set; }
    public string CSTPIS { get; set; }
    public decimal ValorPis { get; set; }
    public decimal ValorCofins { get; set; }
    public int DigVerPaf { get; set; }
    public int NrECF { get; set; }
    /// <summary>
    /// Desconto and DescontoNoItem are two independent fields, so setting one leaves the other at
    /// 0.
    /// </summary>
    public decimal Desconto { get; set; }
    public decimal DescontoNoItem { get; set; }
    public decimal Acrescimo { get; set; }
    public string Transmitido { get; set; }
    public string Classfiscal { get; set; }
    public string Cest { get; set; }
    /// <summary>
    /// ValorCancelado holds an amount, while Cancelado above is only a char flag.
    /// </summary>
    public decimal ValorCancelado { get; set; }
  }
}
