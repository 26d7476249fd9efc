/*
 * Defines the data-access operations callers use, grouped by record type (Reg02 to Reg07, CadECF,
 * Empresa, Produtos), plus a few operations outside those groups. Most lookups take a single
 * filter string named where and return lists of the matching POCO type. Some return one summed
 * decimal instead. Update methods take a filled POCO, or raw Set and Where text.
 */
using BancoDeDados.POCO;
using System;
using System.Collections.Generic;

namespace BancoDeDados.Interfaces
{
  /// <summary>
  /// Extending IDisposable lets callers wrap an implementation in a using block so its resources
  /// are released when the block ends.
  /// </summary>
  public interface IBancoExtensao : IDisposable
  {
    #region Reg02

    IList<Reg02> Reg02_SelecaoRegistrosPendentes(string where);
    IList<Reg02> Reg02_SelecaoRegistro(string where);
    void Reg02_Atualiza_EnvioXML(Reg02 registrosimpressora02);
    void Reg02_Atualiza_Consulta(Reg02 registrosimpressora02);
    #endregion

    #region Reg03

    IList<Reg03> Reg03_SelecaoRegistro(string where);
		decimal Reg03_TotalVendaBrutaSUM(string where);
    void Reg03_Inserir(Reg03 registro03);
    #endregion

    #region Reg04

    IList<Reg04> Reg04_SelecaoRegistro(string where);
    #endregion

    #region Reg05

    /// <summary>
    /// Although it sits in the Reg05 group, it returns Reg03 objects, so each result has the
    /// TotalizadorParcial and ValorAcumulado shape rather than an item line.
    /// </summary>
    IList<Reg03> Reg05_SelecaoTotalizadoresParciais(string where);

    IList<Reg05> Reg05_SelecaoRegistro(string where);

    /// <summary>
    /// Takes a separate groupby string next to the filter, so the summed rows come back one per
    /// group rather than as a single total.
    /// </summary>
    IList<Reg05> Reg05_SelecaoRegistroSUM(string where, string groupby);
		decimal Reg05_SelecaoRegistroCanceladoSUM(string where);
		decimal Reg05_SelecaoTotalVendaBrutaSUM(string where);
    IList<Reg03> Reg05_SelecaoRegistroTX_ICMS(string where);
    void Reg05_Atualiza_Registro(Reg05 registro05);
    /// <summary>
    /// Both the assignment part and the filter are passed as plain strings, so callers build the
    /// full text of each themselves.
    /// </summary>
    void Reg05_Atualiza_ICMS(string Set, string Where);

    #endregion

    #region Reg06

    IList<Reg06> Reg06_SelecaoRegistro(string where);
    #endregion

    #region Reg07

    IList<Reg07> Reg07_SelecaoRegistro(string where);

    #endregion

    #region CadECF

    IList<CadECF> CadECF_SelecaoRegistro(string where);

    #endregion

    #region Empresa

    IList<Empresa> Empresa_SelecaoRegistro(string where);

    #endregion

    #region Produtos

    string Produtos_NCM_Consulta(string codigoBarras);

    #endregion

    #region funções externas

    void SalvarCertificado(string thumbprint);

    /// <summary>
    /// The three parameters match the Protocolo, SituacaoProcessamentoCodigo and Mensagem fields
    /// that both Reg02 and RetornoEnvioXML carry.
    /// </summary>
    void Protocolo_Consulta(string protocolo, int situacaoProcessamentoCodigo, string mensagem);

    #endregion
  }
}
