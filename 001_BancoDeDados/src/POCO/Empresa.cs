/*
 * Holds one company's registration, address, accountant, tax and counter settings as plain
 * settable properties, with no behaviour of its own. Fields ending in Cont describe the
 * accountant's contact data, apart from ContadorPv. They mirror the company's own address fields.
 */
using System;

namespace BancoDeDados.POCO
{
  public class Empresa
  {
    public string Fantasia { get; set; }
    public string Razaosocial { get; set; }
    public string Endereco { get; set; }
    /// <summary>
    /// NumEnder is int, while the accountant's NumEndCont below is a string, so a house number with
    /// letters only fits the latter.
    /// </summary>
    public int NumEnder { get; set; }
    public string Complemento { get; set; }
    public string Bairro { get; set; }
    public string Cidade { get; set; }
    public string CodCidade { get; set; }
    public string UF { get; set; }

    public string CEP { get; set; }
    public string Telefone { get; set; }
    public decimal JurosDia { get; set; }
    public string CNPJ_CPF { get; set; }
    public string InscMunic { get; set; }
    public string CNAE { get; set; }
    public string NCM { get; set; }
    /// <summary>
    /// CodISS here and codiss further down differ only in letter case. C# treats them as two
    /// separate properties, so setting one does not change the other.
    /// </summary>
    public string CodISS { get; set; }
    /// <summary>
    /// These int counters and settings default to 0 when a row does not set them.
    /// </summary>
    public int Conf_Tecla { get; set; }
    public int DiasMaxAtras { get; set; }
    public int UltPedido { get; set; }
    public int ContadorPv { get; set; }
    public string IE_RG { get; set; }
    public string OpSimples { get; set; }
    public decimal ImpSimples { get; set; }
    public string PAF_ECF { get; set; }
    public string PerfilSPED { get; set; }
    public string IndAtividade { get; set; }
    public string EMail { get; set; }
    public string NomeCont { get; set; }
    public string CPFCont { get; set; }
    public string CRCCont { get; set; }
    public string CNPJCont { get; set; }
    public string EndCont { get; set; }
    public string NumEndCont { get; set; }
    public string BaiCont { get; set; }
    public string CidCont { get; set; }
    public string UFCont { get; set; }
    public string CEPCont { get; set; }
    public string ComplCont { get; set; }
    public string CodCidCont { get; set; }
    public string FoneCont { get; set; }
    public string FaxCont { get; set; }
    public string EMailCont { get; set; }

    /// <summary>
    /// The monetary values use decimal, so sums of cents add up exactly with no binary rounding.
    /// </summary>
    public decimal SaldoICMS { get; set; }
    public string CFOPVenda { get; set; }
    public string CFOPst { get; set; }

    public decimal ValorPIS { get; set; }
    public decimal ValorCOFINS { get; set; }
    public string codiss {get; set;}

    public decimal ComissaoGarcon {get; set;}

    public decimal MultaBoleto {get;set;}

    public string Campolivre {get;set;}

    public int FastFoodNrPedido {get;set;}

    /// <summary>
    /// DateTime is not nullable, so a company with no recorded value keeps DateTime.MinValue.
    /// </summary>
    public DateTime DataUltimaRZ {get;set;}

    public  string NomeCertificado {get;set;}
  }
}
