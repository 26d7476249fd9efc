/*
 * Stamps the current local time, formatted as yyyy-MM-dd HH:mm:ss, into one of three timestamp
 * columns of the Empresa table, with one method per column. None of the UPDATEs has a WHERE, so
 * every Empresa row gets the value. Failures are handled inside Banco.Atualizar and are not
 * thrown.
 */
using System;
using WebServiceNFe.Dominio;

namespace WebServiceNFe.Repositorio
{
    public class EmpresaRepositorio
    {
        private readonly Banco _bancoDeDados;
        private readonly Empresa _empresa;
        public EmpresaRepositorio(Banco banco, Empresa empresa)
        {
            _bancoDeDados = banco;
            _empresa = empresa;
        }

        public void SalvarDataHoraUltimaSincronizacao()
        {
            // The timestamp goes into the SQL as a quoted literal; the fixed numeric format keeps
            // quote characters out of it.
            string sql = "" +
                           "UPDATE Empresa SET " +
                           " Manifesto_UltimaSincronizacao = '" + (DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")) + "'";

            _bancoDeDados.Atualizar(sql, _empresa);
        }

        public void SalvarDataHoraUltimaSincronizacaoPorNSU()
        {
            string sql = "" +
                           "UPDATE Empresa SET " +
                           " Manifesto_UltimaSincronizacaoPorNSU = '" + (DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")) + "'";

            _bancoDeDados.Atualizar(sql, _empresa);
        }

        public void SalvarDataHoraDoUltimoEvento()
        {
            string sql = "" +
                           "UPDATE Empresa SET " +
                           " Manifesto_DataHoraDoUltimoEvento = '" + (DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")) + "'";

            _bancoDeDados.Atualizar(sql, _empresa);
        }
    }
}
