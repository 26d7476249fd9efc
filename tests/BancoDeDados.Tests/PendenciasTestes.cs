/*
 * Covers the table of pending items kept for the developer, which is emptied and then refilled. It
 * also covers how a taxpayer's pending-items XML is parsed into Z-reductions and stock reports,
 * including an ECF with no pending items. Last, it checks that the ODBC service runs each of its
 * four kinds of statement and fails on a bad query.
 */
using System;
using System.Linq;
using BancoDeDados;
using BancoDeDados.POCO;
using BancoDeDados.Servico;
using Xunit;

public class PendenciasTestes
{
    [Fact]
    public void PendenciasDesenvolvedor_LimpaEGrava()
    {
        using (var banco = new RALTERO_Banco())
        {
            // This row is written before LimpaTabela, so finding one row afterwards proves the
            // clear removed it and any rows left by earlier runs.
            banco.ConsultaPendenciasDesenvolvedor_Insert(new ConsultaPendenciasDesenvolvedor { Ie = "111", NomeEmpresarial = "Antiga", QuantidadePendencias = 1 });
            banco.ConsultaPendenciasDesenvolvedor_LimpaTabela();
            // The apostrophe in the name must reach the table unchanged, as the assertion below
            // expects.
            banco.ConsultaPendenciasDesenvolvedor_Insert(new ConsultaPendenciasDesenvolvedor { Ie = "222", NomeEmpresarial = "Padaria D'Ouro", QuantidadePendencias = 3 });
        }
        var linhas = Bd.Consulta("RALTERO", "SELECT IE, NomeEmpresarial, QuantidadePendencias FROM clientes_pendenciasblocox").Rows;
        Assert.Equal(1, linhas.Count);
        Assert.Equal("Padaria D'Ouro", linhas[0]["NomeEmpresarial"]);
        Assert.Equal(3, Convert.ToInt32(linhas[0]["QuantidadePendencias"]));
    }

    [Fact]
    public void PendenciasContribuinte_LeReducoesEEstoques()
    {
        // Two ECF entries: the first has one pending item, the second has a count of 0 and no
        // Pendencias element; there is also one stock entry with one pending item.
        string xml = "<Retorno><ReducoesZ>"
            + "<Ecf><NumeroFabricacaoEcf>BE0001</NumeroFabricacaoEcf><SituacaoPafEcfCodigo>1</SituacaoPafEcfCodigo><SituacaoPafEcfDescricao>Autorizado</SituacaoPafEcfDescricao><QuantidadePendencias>2</QuantidadePendencias>"
            + "<Pendencias><Pendencia><Codigo>1</Codigo><Descricao>RZ nao enviada</Descricao><Quantidade>2</Quantidade></Pendencia></Pendencias></Ecf>"
            + "<Ecf><NumeroFabricacaoEcf>BE0002</NumeroFabricacaoEcf><SituacaoPafEcfCodigo>1</SituacaoPafEcfCodigo><SituacaoPafEcfDescricao>Autorizado</SituacaoPafEcfDescricao><QuantidadePendencias>0</QuantidadePendencias></Ecf>"
            + "</ReducoesZ><Estoques><Estoque><DataReferencia>2026-10-31</DataReferencia><Pendencias>"
            + "<Pendencia><Codigo>5</Codigo><Descricao>Estoque nao enviado</Descricao><Quantidade>1</Quantidade></Pendencia></Pendencias></Estoque></Estoques></Retorno>";

        PendenciasContribuinte p = PendenciasContribuinte.PendenciasLista(xml);

        Assert.Equal(new[] { "BE0001", "BE0002" }, p.Reducoes.Select(e => e.NumeroFabricacaoEcf));
        Pendencia rz = Assert.Single(p.Reducoes[0].Pendencias);
        Assert.Equal("RZ nao enviada", rz.Descriao);
        Assert.Equal(2, rz.Quantidade);
        // An Ecf without a Pendencias element yields null, not an empty list.
        Assert.Null(p.Reducoes[1].Pendencias);
        Assert.Equal("2026-10-31", p.Estoques.Single().DataReferencia);
        // Codigo is kept as text, so the 5 comes back as "5".
        Assert.Equal("5", p.Estoques[0].Pendencias.Single().Codigo);
    }

    // The service 008/010 use for their own tables.
    [Fact]
    public void ServicoODBC_SelectInsertUpdateDelete()
    {
        var servico = new BancoDeDadosMySQLServico("DSN=RALTERO");
        string cod = Bd.Serie();
        Assert.True(servico.VerificarConexao());
        // Each step is checked by the next: 1.5 is inserted, updated to 7, read back as 7,
        // deleted, and then the same select finds no rows.
        servico.Insert("INSERT INTO balancofinal (Codigo, Quantidade, DataBalanco) VALUES ('" + cod + "', 1.5, '2026-01-31')");
        servico.Update("UPDATE balancofinal SET Quantidade = 7 WHERE Codigo = '" + cod + "'");
        Assert.Equal(7m, Convert.ToDecimal(servico.Select("SELECT Quantidade FROM balancofinal WHERE Codigo = '" + cod + "'").Rows[0]["Quantidade"]));
        servico.Delete("DELETE FROM balancofinal WHERE Codigo = '" + cod + "'");
        Assert.Empty(servico.Select("SELECT Quantidade FROM balancofinal WHERE Codigo = '" + cod + "'").Rows.Cast<object>());
        // Assert.Throws needs the exact type, so a query on a missing table must raise
        // System.Exception itself and not a subclass.
        Assert.Throws<Exception>(() => servico.Select("SELECT * FROM tabela_que_nao_existe"));
    }
}
