/*
 * Checks the database calls used to verify and send the totals of a Redução Z, running the same
 * steps against the ECF and RALTERO databases. Three reg05 item rows and three reg03 totalizer
 * rows are written for one printer serie, and every query filters on that serie. Rates found in
 * reg05 are matched to reg03 names and renamed to them. A rate missing from reg03 is inserted
 * there with the reg05 sum. The sums of the gross sale and of each product are then checked
 * against the seeded values.
 */
using System.Linq;
using BancoDeDados;
using BancoDeDados.Interfaces;
using BancoDeDados.POCO;
using Xunit;

public class TotaisTestes
{
    // The calls EnvioRZ_RequisitoLVIII (005) makes to check and send the totals of a Redução Z.
    [Theory]
    [InlineData("ECF")]
    [InlineData("RALTERO")]
    public void TotaisDaReducaoZ_Reg03EReg05(string dsn)
    {
        string s = Bd.Serie();
        // Two Refrigerante items (20.00 and 10.00) are not cancelled and carry rate '18,00'. The
        // Pao item (5.00) is cancelled and carries 'F1', so each later sum can be traced back to
        // these rows.
        string reg05 = "INSERT INTO reg05 (SerieImpressora, DataMov, COO, CCF, NumeroItem, CodigoProd, Descricao, Quantidade, Unidade, ValorTotalLiquido, Tx_ICMS, Cancelado) VALUES ";
        Bd.Executa(dsn, reg05 + "('" + s + "', '2026-11-02', 101, 1, 1, '7891000100103', 'Refrigerante', 2, 'UN', 20.00, '18,00', 'N'),"
            + "('" + s + "', '2026-11-02', 102, 2, 1, '7891000100103', 'Refrigerante', 1, 'UN', 10.00, '18,00', 'N'),"
            + "('" + s + "', '2026-11-02', 103, 3, 1, '123', 'Pao', 1, 'UN', 5.00, 'F1', 'S')");
        Bd.Executa(dsn, "INSERT INTO reg03 (SerieImpressora, DataMov, CRZ, TotalizadorParcial, ValorAcumulado) VALUES "
            + "('" + s + "', '2026-11-02', 7, 'T18,00', 30.00), ('" + s + "', '2026-11-02', 7, 'Can-T', 5.00), ('" + s + "', '2026-11-02', 7, 'OPNF', 2.00)");
        // Every select and update is limited to this serie, so rows left in the shared databases
        // by other runs never enter the totals.
        string onde = " WHERE SerieImpressora = '" + s + "'";

        // Both classes are used through IBancoExtensao, and the theory repeats the whole path once
        // per DSN.
        using (IBancoExtensao banco = dsn == "ECF" ? (IBancoExtensao)new ECF_Banco() : new RALTERO_Banco())
        {
            // Three reg05 rows carry only two rates, so the selection is expected to give one
            // entry per distinct rate.
            Assert.Equal(new[] { "18,00", "F1" }, banco.Reg05_SelecaoRegistroTX_ICMS(onde + " AND DATAMOV = '2026-11-02'").Select(r => r.TotalizadorParcial).OrderBy(t => t));

            // A rate of reg05 found in reg03 only by LIKE takes reg03's name.
            var achado = banco.Reg03_SelecaoRegistro(onde + " AND CRZ = 7 AND TotalizadorParcial LIKE '%18,00%'");
            // Single fails if the LIKE also matched 'Can-T' or 'OPNF', so only 'T18,00' may hold
            // '18,00'.
            Assert.Equal(7, achado.Single().CRZ);
            banco.Reg05_Atualiza_ICMS("SET Tx_ICMS = '" + achado.First().TotalizadorParcial + "'", onde + " AND tx_icms = '18,00' AND DataMov = '2026-11-02'");
            // After the rename both Refrigerante rows read 'T18,00', while the Pao row keeps 'F1'.
            Assert.Equal(new[] { "F1", "T18,00" }, banco.Reg05_SelecaoRegistroTX_ICMS(onde).Select(r => r.TotalizadorParcial).OrderBy(t => t));

            // A rate missing from reg03 is written there with the sum of reg05.
            banco.Reg03_Inserir(new Reg03 { SerieImpressora = s, DataMovimentacao = new System.DateTime(2026, 11, 2), CRZ = 7, TotalizadorParcial = "F1",
                ValorAcumulado = banco.Reg05_SelecaoRegistroCanceladoSUM(onde + " AND DATAMOV = '2026-11-02' AND tx_icms = 'F1' AND CANCELADO = 'S' ") });
            // Only the cancelled Pao row has 'F1', so the inserted totalizer is 5.00.
            Assert.Equal(5.00m, banco.Reg03_SelecaoRegistro(onde + " AND TotalizadorParcial = 'F1'").Single().ValorAcumulado);

            // The reg03 rows now hold 30.00, 5.00, 2.00 and 5.00, and the expected 40.00 is 30.00
            // + 5.00 + 5.00, without the 2.00 of OPNF.
            Assert.Equal(40.00m, banco.Reg03_TotalVendaBrutaSUM(onde + " AND CRZ = 7"));
            // Not-cancelled items in COO 101 to 103 are 20.00 + 10.00 = 30.00.
            Assert.Equal(30.00m, banco.Reg05_SelecaoTotalVendaBrutaSUM(" WHERE CANCELADO = 'N' AND SerieImpressora = '" + s + "' AND COO BETWEEN 101 AND 103"));
            // The same range with CANCELADO not 'N' leaves only the Pao item, 5.00.
            Assert.Equal(5.00m, banco.Reg05_SelecaoTotalVendaBrutaSUM(" WHERE CANCELADO <> 'N' AND SerieImpressora = '" + s + "' AND COO BETWEEN 101 AND 103"));

            // Grouping by CodigoProd joins the two renamed Refrigerante rows into one product:
            // quantity 2 + 1 = 3 and value 20.00 + 10.00 = 30.00, with nothing cancelled.
            Reg05 produto = banco.Reg05_SelecaoRegistroSUM(onde + " AND tx_icms = 'T18,00' AND COO BETWEEN 101 AND 103", " Group by CodigoProd ").Single();
            Assert.Equal("7891000100103", produto.CodigoProduto);
            Assert.Equal(3m, produto.Quantidade);
            Assert.Equal(30.00m, produto.ValortotalLiquido);
            Assert.Equal(0m, produto.ValorCancelado);
        }
    }
}
