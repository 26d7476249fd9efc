/*
 * Checks, on the shared test database reached through the ECF and RALTERO DSNs, how the database
 * classes read and write four kinds of data. Company settings come back with punctuation taken out
 * of registration numbers. Separate date and time columns are joined into one DateTime. A month's
 * purchases are summed per product. A stock report's send and processing state is recorded, then
 * read back straight from the table.
 */
using System;
using System.Linq;
using BancoDeDados;
using BancoDeDados.Interfaces;
using BancoDeDados.POCO;
using Xunit;

public class EmpresaEstoqueTestes
{
    [Fact]
    public void Empresa_LeInscricaoECertificadoSemPontuacao()
    {
        // The table is emptied first so that the empty filter below finds exactly the one row
        // inserted here, which Single requires; tests never run in parallel, so no other test adds
        // rows in between.
        Bd.Executa("ECF", "DELETE FROM configgeral");
        Bd.Executa("ECF", "INSERT INTO configgeral (IE_RG, NomeCertificado) VALUES ('123.456/789-0', 'AB12')");
        Bd.Executa("RALTERO", "DELETE FROM empresa");
        Bd.Executa("RALTERO", "INSERT INTO empresa (CNPJ_CPF, IE_RG, NomeCertificado) VALUES ('12.345.678/0001-90', '123.456/789-0', 'CD34')");

        using (var ecf = new ECF_Banco())
        {
            Empresa e = ecf.Empresa_SelecaoRegistro("").Single();
            // The stored '123.456/789-0' must come back as digits only, while the certificate name
            // comes back as stored.
            Assert.Equal("1234567890", e.IE_RG);
            Assert.Equal("AB12", e.NomeCertificado);
        }
        using (var raltero = new RALTERO_Banco())
        {
            Empresa e = raltero.Empresa_SelecaoRegistro("").Single();
            // The CNPJ is read the same way: '12.345.678/0001-90' becomes 12345678000190.
            Assert.Equal("12345678000190", e.CNPJ_CPF);
            Assert.Equal("1234567890", e.IE_RG);
            Assert.Equal("CD34", e.NomeCertificado);
        }
    }

    [Fact]
    public void CadECF_JuntaADataEAHoraDeInstalacaoEDeCadastro()
    {
        // The same row and the same expectations apply to both databases, so both classes must map
        // cadecf alike.
        foreach (string dsn in new[] { "ECF", "RALTERO" })
        {
            // A fresh series keeps this row apart from rows that earlier runs left in cadecf, and
            // the WHERE below selects only it.
            string serie = Bd.Serie();
            Bd.Executa(dsn, "INSERT INTO cadecf (Serie, DataInstSB, HoraInstSB, DataCadECF, HoraCadECF, DataEstAnter, HoraEstAnter) VALUES ('" + serie + "', '2024-03-05', '10:20:30', '2024-03-06', '08:00:00', '2024-02-01', '09:15:00')");
            using (IBancoExtensao banco = dsn == "ECF" ? (IBancoExtensao)new ECF_Banco() : new RALTERO_Banco())
            {
                CadECF c = banco.CadECF_SelecaoRegistro("WHERE Serie = '" + serie + "'").Single();
                // Each date column is paired with its time column (10:20:30 on the install date);
                // the DataEstAnter and HoraEstAnter pair is inserted but not checked.
                Assert.Equal(new DateTime(2024, 3, 5, 10, 20, 30), c.DataInstSBHoraInstSB);
                Assert.Equal(new DateTime(2024, 3, 6, 8, 0, 0), c.DataCadECFHoraCadECF);
            }
        }
    }

    // The calls EnvioEstoque_RequisitoLIX (005) makes to build and record a stock report.
    [Fact]
    public void Estoque_ProdutosComprasEEnvioXML()
    {
        // Both products share this prefix, so StartsWith below catches the active one and the
        // inactive 'X' one; Assert.Single then proves the product with Ativo 'N' is left out.
        string cod = Bd.Serie();
        Bd.Executa("RALTERO", "INSERT INTO produtos (CodFabr, Descricao, Cest, ClassFiscal, Unidade, Venda, CodICMS, IPPT, CST2, Ativo, Sped_TipoItem) VALUES "
            + "('" + cod + "', 'Produto A', '1234567', '22021000', 'UN', 3.50, '060', 'P', '60', 'S', '00'),"
            + "('" + cod + "X', 'Inativo', '', '', 'UN', 1, '', 'T', '', 'N', '00')");
        // The negative balance of -12.5 must reach Quantidade unchanged.
        Bd.Executa("RALTERO", "INSERT INTO balancofinal (Codigo, Quantidade, DataBalanco) VALUES ('" + cod + "', -12.5, '2026-10-31'), ('" + cod + "X', 4, '2026-10-31')");
        Bd.Executa("RALTERO", "INSERT INTO movsaient (Codigo, DataEmissao, EntrSai, Qtd_Cx, QuantUnit, Vlr_Tot_Item, BaseCalcST, ImpostoST, ImpostoICMS) VALUES "
            + "('" + cod + "', '2026-10-05', 'E', 2, 2, 10.00, 12.00, 1.20, 1.80), ('" + cod + "', '2026-10-20', 'E', 3, 3, 20.00, 24.00, 2.40, 3.60),"
            + "('" + cod + "', '2026-10-21', 'S', 1, 1, 99.00, 0, 0, 0)");

        int id;
        using (var banco = new RALTERO_Banco())
        {
            var produtos = banco.Produto_SelecaoRegistro(new DateTime(2026, 10, 31)).Where(p => p.CodFabr.StartsWith(cod)).ToList();
            Produto p1 = Assert.Single(produtos);
            Assert.Equal(-12.5m, p1.Quantidade);
            Assert.Equal("22021000", p1.CodigoNCM);
            Assert.Equal(3.50m, p1.ValorUnitario);
            Assert.Equal("P", p1.IPPT);

            // Only the two 'E' rows count, and the 'S' row worth 99.00 is ignored: value 10.00 +
            // 20.00 = 30.00, quantity 2 + 3 = 5, ICMS 1.80 + 3.60 = 5.40, ST base 12.00 + 24.00 =
            // 36.00, ST tax 1.20 + 2.40 = 3.60.
            Produto compra = banco.Produto_Movsaient_Lista("WHERE left(dataemissao,7) = '2026-10' AND entrsai = 'E'").Single(p => p.CodFabr == cod);
            Assert.Equal(30.00m, compra.ValorTotalAquisicao);
            Assert.Equal(5m, compra.QuantidadeTotalAquisicao);
            Assert.Equal(5.40m, compra.ValorTotalICMSDebitoFornecedor);
            Assert.Equal(36.00m, compra.ValorBaseCalculoICMSST);
            Assert.Equal(3.60m, compra.ValorTotalICMSST);

            // The XML carries an apostrophe, which the insert must store without breaking its
            // statement; the returned id is used to find the row again.
            id = banco.Produto_EnvioEstoqueXML_Insert(new RetornoEnvioXML { DataReferencia = new DateTime(2026, 10, 31), Protocolo = "", Xml = "<DadosEstoque>d'a</DadosEstoque>" });
            // A new report has not reached processing code 1, so it is listed among the pending
            // ones.
            Assert.Contains(id, banco.Produto_SelecaoEnvioEstoqueXML(" WHERE DataReferencia = '2026-10-31' AND situacaoprocessamentocodigo <> 1 ").Select(r => r.Id));

            // The update records the protocol, the new XML and the send date; Protocolo_Consulta
            // then marks the report with that protocol as code 1, and it leaves the pending list.
            banco.Produto_EnvioEstoqueXML_Update(new RetornoEnvioXML { Id = id, Protocolo = "E" + cod, Xml = "<DadosEstoque/>", DataEnvioXml = new DateTime(2026, 11, 1), HoraEnvioXml = new DateTime(2026, 11, 1, 9, 30, 0) });
            banco.Protocolo_Consulta("E" + cod, 1, "Processado");
            Assert.DoesNotContain(id, banco.Produto_SelecaoEnvioEstoqueXML(" WHERE DataReferencia = '2026-10-31' AND situacaoprocessamentocodigo <> 1 ").Select(r => r.Id));
        }
        // The row is read directly through Bd, so the stored columns are checked and not the
        // class's own mapping; DataEnvioXML holds only the date.
        var linha = Bd.Consulta("RALTERO", "SELECT Protocolo, XML, DataEnvioXML, Mensagem FROM estoquexml WHERE ID = " + id).Rows[0];
        Assert.Equal("E" + cod, linha["Protocolo"]);
        Assert.Equal("<DadosEstoque/>", linha["XML"]);
        Assert.Equal(new DateTime(2026, 11, 1), Convert.ToDateTime(linha["DataEnvioXML"]));
        Assert.Equal("Processado", linha["Mensagem"]);
    }
}
