/*
 * Loads the company's identity from the first row of the Empresa table when constructed, and keeps
 * the Banco so the certificate name can be written back later. Cnpj and IE are stored with
 * slashes, dots and hyphens removed, so XML later built from Cnpj carries digits only.
 */
using System.Data.Odbc;
using System.Text;
using WebServiceNFe.Repositorio;

namespace WebServiceNFe.Dominio
{
    public class Empresa
    {
        private readonly Banco _bancoDeDados;
        public string IE { get;  private set; }
        public string Nome { get; private set; }
        public string Fantasia { get; private set; }
        public string Cidade { get; private set; }
        public string Cnpj { get; private set; }
        public string Certificado { get; private set; }
        public Empresa(Banco banco)
        {
            _bancoDeDados = banco;
            OdbcDataReader odbcDataReader = banco.Selecao("SELECT NomeCertificado,cnpj_cpf, ie_rg,cidade,razaosocial,fantasia FROM Empresa ");
            // If the select failed, or no row came back, every property stays null; only the first
            // row is ever read.
            if (banco._ErroSQL == null)
            {
                if (odbcDataReader.Read())
                {
                    Nome = odbcDataReader.GetString(odbcDataReader.GetOrdinal("razaosocial"));
                    Fantasia = odbcDataReader.GetString(odbcDataReader.GetOrdinal("fantasia"));
                    Cidade = odbcDataReader.GetString(odbcDataReader.GetOrdinal("cidade"));
                    Cnpj = System.Convert.ToString(odbcDataReader.GetString(odbcDataReader.GetOrdinal("cnpj_cpf")).Replace("/", "").Replace(".", "").Replace("-", ""));
                    Certificado = odbcDataReader.GetString(odbcDataReader.GetOrdinal("NomeCertificado"));
                    IE = System.Convert.ToString(odbcDataReader.GetString(odbcDataReader.GetOrdinal("ie_rg")).Replace("/", "").Replace(".", "").Replace("-", ""));
                }
            }
        }

        /// <summary>
        /// Writes the thumbprint into NomeCertificado of every Empresa row, since the UPDATE has no
        /// WHERE. A failure is logged and left in the Banco's _ErroSQL rather than thrown.
        /// </summary>
        public void SalvarCertificado(string thumbprint)
        {
            StringBuilder sql = new StringBuilder();
            sql.Append("UPDATE Empresa SET " +
                        " NomeCertificado = ?");
            _bancoDeDados.Atualizar(System.Convert.ToString(sql), this, thumbprint);
        }
    }
}
