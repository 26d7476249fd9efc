/*
 * Pairs a taxpayer's identifiers with a pending-item count and a parsed PendenciasContribuinte. Id
 * has a private setter, so only code inside this class can assign it.
 */
namespace BancoDeDados.POCO
{
  public class ConsultaPendenciasDesenvolvedor
  {
    public int Id { get; private set; }
    public string Ie { get; set; }
    public string NomeEmpresarial { get; set; }
    public int QuantidadePendencias { get; set; }
    public PendenciasContribuinte Pendencias { get; set; }
  }
}
