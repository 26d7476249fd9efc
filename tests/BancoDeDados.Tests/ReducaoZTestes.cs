/*
 * Runs the Z-reduction (reg02) reads and updates on both databases through IBancoExtensao, and
 * reads the start date of Bloco X from configgeral. Abre picks the class by DSN, and InsereReg02
 * writes one reg02 row for a given series, CRZ and protocol. Each test then finds its own row by
 * that series.
 */
using System;
using System.Linq;
using BancoDeDados;
using BancoDeDados.Interfaces;
using BancoDeDados.POCO;
using Xunit;

public class ReducaoZTestes
{
    static IBancoExtensao Abre(string dsn)
    {
        // "ECF" gives ECF_Banco, and any other name gives RALTERO_Banco.
        return dsn == "ECF" ? (IBancoExtensao)new ECF_Banco() : new RALTERO_Banco();
    }

    static void InsereReg02(string dsn, string serie, int crz, string protocolo)
    {
        // The fixed counters and amounts here (COO range 100 to 119, gross 150.75, GT 98765.43)
        // are the values the reads below assert.
        Bd.Executa(dsn, "INSERT INTO reg02 (SerieImpressora, CRZ, COO, CRO, DataMov, DataEmissao, HoraEmissao, VendaBrutaDiaria, COOIni, COOFin, GTAtual, DigVerPaf, NrECF, Protocolo) VALUES ('"
            + serie + "', " + crz + ", 120, 3, '2026-11-02', '2026-11-02', '22:15:30', 150.75, 100, 119, 98765.43, 1, 1, '" + protocolo + "')");
    }

    [Theory]
    [InlineData("ECF")]
    [InlineData("RALTERO")]
    public void ReducaoZ_LeMarcaEnviadaEAtualizaConsulta(string dsn)
    {
        string serie = Bd.Serie();
        InsereReg02(dsn, serie, 7, "");
        using (IBancoExtensao banco = Abre(dsn))
        {
            // An empty protocol marks a reduction not yet sent; this is the filter used to pick
            // pending rows.
            Reg02 rz = banco.Reg02_SelecaoRegistro(" WHERE SerieImpressora = '" + serie + "' AND protocolo = ''").Single();
            Assert.Equal(7, rz.CRZ);
            // DataEmissao and HoraEmissao are joined into one DateTime, 22:15:30 on the emission
            // day.
            Assert.Equal(new DateTime(2026, 11, 2, 22, 15, 30), rz.DataEmissao);
            Assert.Equal(150.75m, rz.VendaBrutaDiaria);
            Assert.Equal(98765.43m, rz.GTAtual);
            Assert.Equal(100, rz.COOIni);
            Assert.Equal(119, rz.COOFin);

            rz.Protocolo = "PROT-" + serie;
            rz.Saida = "<Reducao/>";
            rz.DataEnvio = new DateTime(2026, 11, 3, 8, 0, 1);
            rz.SituacaoProcessamentoCodigo = 0;
            // Once the protocol is stored the row no longer matches protocolo = '', hence the
            // empty result below.
            banco.Reg02_Atualiza_EnvioXML(rz);

            Assert.Empty(banco.Reg02_SelecaoRegistro(" WHERE SerieImpressora = '" + serie + "' AND protocolo = ''"));

            rz.Mensagem = "Processado";
            rz.SituacaoProcessamentoCodigo = 1;
            // The protocol is blanked before the consultation update, yet the table still holds
            // "PROT-" plus the series afterwards, so this update is expected to leave Protocolo
            // alone.
            rz.Protocolo = "";
            banco.Reg02_Atualiza_Consulta(rz);
        }
        var linha = Bd.Consulta(dsn, "SELECT Protocolo, Saida, DataEnvioXML, HoraEnvioXML, SituacaoProcessamentoCodigo, Mensagem FROM reg02 WHERE SerieImpressora = '" + serie + "'").Rows[0];
        Assert.Equal("PROT-" + serie, linha["Protocolo"]);
        Assert.Equal("<Reducao/>", linha["Saida"]);
        // DataEnvioXML holds only the date; the 08:00:01 goes to HoraEnvioXML, which is selected
        // but not checked.
        Assert.Equal(new DateTime(2026, 11, 3), Convert.ToDateTime(linha["DataEnvioXML"]));
        Assert.Equal(1, Convert.ToInt32(linha["SituacaoProcessamentoCodigo"]));
        Assert.Equal("Processado", linha["Mensagem"]);
    }

    [Fact]
    public void ObterDataDeInicioDoBlocoX_LeConfigGeral()
    {
        // Emptying configgeral first leaves one row, the one whose BlocoX_Inicio is read below.
        Bd.Executa("ECF", "DELETE FROM configgeral");
        Bd.Executa("ECF", "INSERT INTO configgeral (IE_RG, NomeCertificado, BlocoX_Inicio) VALUES ('123.456.789-0', 'ABCDEF', '2026-10-01')");
        using (var banco = new ECF_Banco())
            Assert.Equal(new DateTime(2026, 10, 1), banco.ObterDataDeInicioDoBlocoX());
    }

    [Theory]
    [InlineData("ECF")]
    [InlineData("RALTERO")]
    public void ProtocoloConsulta_GravaSituacaoNaReducaoDoProtocolo(string dsn)
    {
        string serie = Bd.Serie();
        // The reduction gets protocol "P" plus the series; Protocolo_Consulta must find it by that
        // protocol and write code 2 and the message.
        InsereReg02(dsn, serie, 8, "P" + serie);
        using (IBancoExtensao banco = Abre(dsn))
            banco.Protocolo_Consulta("P" + serie, 2, "Rejeitado");
        var linha = Bd.Consulta(dsn, "SELECT SituacaoProcessamentoCodigo, Mensagem FROM reg02 WHERE SerieImpressora = '" + serie + "'").Rows[0];
        Assert.Equal(2, Convert.ToInt32(linha["SituacaoProcessamentoCodigo"]));
        Assert.Equal("Rejeitado", linha["Mensagem"]);
    }
}
