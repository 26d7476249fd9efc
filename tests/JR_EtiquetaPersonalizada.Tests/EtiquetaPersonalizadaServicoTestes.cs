/*
 * Tests the custom label service on the ODBC database through a service, infra and database chain,
 * and its upload to and download from the server at JRSERVIDOR_URL. Parallel runs are turned off
 * for the whole assembly because all tests write to the same tables. Tests create labels with
 * NovaEtiqueta and look them up again with Buscar, so assertions read stored rows rather than
 * objects in memory. Element tests answer the confirmation prompt through MessageBox.Resposta, and
 * the preview test works only on objects in memory.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using BancoDeDados.Servico;
using JR_EtiquetaPersonalizada.Dominio.Entidades;
using JR_EtiquetaPersonalizada.Dominio.Enumeraveis;
using JR_EtiquetaPersonalizada.Dominio.Filtros;
using JR_EtiquetaPersonalizada.Infra;
using JR_EtiquetaPersonalizada.Servico;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace JR_EtiquetaPersonalizada.Tests
{
    /// <summary>
    /// Through the chain App builds (DSN RALTERO → infra → service), on the private MariaDB and the
    /// 9810 stand-in (JRSERVIDOR_URL).
    /// </summary>
    public class EtiquetaPersonalizadaServicoTestes
    {
        private readonly EtiquetaPersonalizadaServico _servico =
            new EtiquetaPersonalizadaServico(new EtiquetaPersonalizadaInfra(new BancoDeDadosMySQLServico("DSN=RALTERO")));

        private CadastroDeEtiquetaPersonalizada NovaEtiqueta(string nome)
        {
            // EhNovo = true makes the save insert a new row; the three columns and the 2.5 cm
            // height are checked after reading back.
            var etiqueta = new CadastroDeEtiquetaPersonalizada(nome) { EhNovo = true };
            etiqueta.Papel.QuantidadeDeColunas = 3;
            etiqueta.Etiqueta.Altura.Centimetros = 2.5m;
            _servico.SalvarCadastroDeEtiqueta(etiqueta);
            return etiqueta;
        }

        private CadastroDeEtiquetaPersonalizada Buscar(string guid) =>
            _servico.ObterListaDeEtiquetas(new FiltroDeEtiquetaElemento(EnumEstatusDoCadastro.Todos)).SingleOrDefault(x => x.GUID == guid);

        [Fact]
        public void NovaEtiquetaEhGravadaEListadaPorNomeEEstatus()
        {
            // A random suffix makes the name unique, so the name filter below matches only this
            // label.
            var nome = "Gondola " + Guid.NewGuid().ToString("N").Substring(0, 8);
            var etiqueta = NovaEtiqueta(nome);

            var lida = _servico.ObterListaDeEtiquetas(new FiltroDeEtiquetaElemento(EnumEstatusDoCadastro.Ativos, nome.Split(' ')[1])).Single();
            Assert.Equal(etiqueta.GUID, lida.GUID);
            Assert.Equal(3, lida.Papel.QuantidadeDeColunas);
            Assert.Equal(1418, lida.Etiqueta.Altura.Twips);
            // A new label is active, so filtering by Desativados with the same name returns
            // nothing.
            Assert.Empty(_servico.ObterListaDeEtiquetas(new FiltroDeEtiquetaElemento(EnumEstatusDoCadastro.Desativados, nome.Split(' ')[1])));
        }

        [Fact]
        public void DesativaEReativaAsEtiquetasMarcadas()
        {
            var marcada = NovaEtiqueta("Marcada");
            var outra = NovaEtiqueta("Outra");
            var lista = new List<CadastroDeEtiquetaPersonalizada> { Buscar(marcada.GUID), Buscar(outra.GUID) };
            // Only the marked label changes: the unmarked one stays active while the list is
            // deactivated.
            lista[0].Selecionado = true;

            _servico.DefinirEstatusDoCadastroDeEtiquetas(lista, false);
            Assert.False(Buscar(marcada.GUID).Ativo);
            Assert.True(Buscar(outra.GUID).Ativo);

            _servico.DefinirEstatusDoCadastroDeEtiquetas(lista, true);
            Assert.True(Buscar(marcada.GUID).Ativo);
        }

        [Fact]
        public void ElementoNovoEhGravadoDesativadoEOferecidoDeVoltaSemDuplicarOTipo()
        {
            var etiqueta = NovaEtiqueta("Com elementos");
            // A barcode element comes back as the EtiquetaCodigoDeBarras subtype.
            Assert.IsType<EtiquetaCodigoDeBarras>(_servico.ObterNovoEtiquetaElemento(EnumTipoDeElementoDeEtiqueta.Código_De_Barras, etiqueta.GUID));
            var preco = _servico.ObterNovoEtiquetaElemento(EnumTipoDeElementoDeEtiqueta.Preço, etiqueta.GUID);
            preco.EhTemporario = true;

            // ObterEtiquetaElemento saves the element, and the one it returns is no longer
            // temporary even though the flag was set.
            Assert.False(_servico.ObterEtiquetaElemento(preco).EhTemporario);
            var lido = _servico.ObterElementosDaEtiqueta(etiqueta.GUID).Single();
            _servico.DesativarElemento(lido);
            // Deactivating keeps the row, now inactive, as the label's only element.
            Assert.False(_servico.ObterElementosDaEtiqueta(etiqueta.GUID).Single().Ativo);

            // Adding the same type again offers the inactive one back; "Yes" reactivates it.
            MessageBox.Resposta = MessageBoxResult.Yes;
            var outroPreco = _servico.ObterNovoEtiquetaElemento(EnumTipoDeElementoDeEtiqueta.Preço, etiqueta.GUID);
            outroPreco.TamanhoDaFonte = 30;
            var reativado = _servico.ObterEtiquetaElemento(outroPreco);
            // The same Id shows the stored row was reused, and it keeps its stored font size of 10
            // instead of the 30 set on the new element.
            Assert.Equal(lido.Id, reativado.Id);
            var elementos = _servico.ObterElementosDaEtiqueta(etiqueta.GUID).ToList();
            Assert.Single(elementos);
            Assert.True(elementos[0].Ativo);
            Assert.Equal(10, elementos[0].TamanhoDaFonte);

            // "No" saves the new configuration over the row of that type.
            MessageBox.Resposta = MessageBoxResult.No;
            _servico.ObterEtiquetaElemento(outroPreco);
            Assert.Equal(30, _servico.ObterElementosDaEtiqueta(etiqueta.GUID).Single().TamanhoDaFonte);
        }

        [Fact]
        public void EnviaAsMarcadasAoServidorEBaixaInserindoEAtualizandoPorGuid()
        {
            var enviada = NovaEtiqueta("Enviada");
            // Gives the uploaded label one Descrição element, which the download must bring back.
            _servico.ObterEtiquetaElemento(_servico.ObterNovoEtiquetaElemento(EnumTipoDeElementoDeEtiqueta.Descrição, enviada.GUID));
            var naoMarcada = NovaEtiqueta("Nao marcada");
            var lista = new List<CadastroDeEtiquetaPersonalizada> { Buscar(enviada.GUID), Buscar(naoMarcada.GUID) };
            lista[0].Selecionado = true;
            // Only the marked label is sent; the last assertion checks that the unmarked one never
            // reached the server.
            _servico.EnviarListaDeCadastroDeEtiquetas(lista);

            // Renamed here after the upload: the download must update it back and leave one row.
            var local = Buscar(enviada.GUID);
            local.Nome = "Renomeada";
            _servico.SalvarCadastroDeEtiqueta(local);
            var bd = new BancoDeDadosMySQLServico("DSN=RALTERO");
            // Removes the local elements, so only the download can bring them back.
            bd.Delete($"delete from etiquetapersonalizada_elemento where Etiquetapersonalizada_GUID = '{enviada.GUID}'");

            _servico.BaixarListaDeCadastroDeEtiquetas();

            Assert.Equal("Enviada", Buscar(enviada.GUID).Nome);
            Assert.Equal(EnumTipoDeElementoDeEtiqueta.Descrição, _servico.ObterElementosDaEtiqueta(enviada.GUID).Single().Tipo);
            // Exactly one row for the GUID shows the download updated the existing label instead
            // of inserting a second one.
            Assert.Equal(1, bd.Select($"select count(*) from etiquetapersonalizada where Guid = '{enviada.GUID}'").Rows[0][0] is var n ? Convert.ToInt32(n) : -1);

            // A label only on the server is inserted.
            bd.Delete($"delete from etiquetapersonalizada where Guid = '{enviada.GUID}'");
            _servico.BaixarListaDeCadastroDeEtiquetas();
            Assert.NotNull(Buscar(enviada.GUID));
            Assert.DoesNotContain(lista[1].GUID, new Servidor().Guids());
        }

        [Fact]
        public void PreviaCalculaAPaginaEAsPosicoesDasEtiquetasDeExemplo()
        {
            var etiqueta = new CadastroDeEtiquetaPersonalizada("Previa");
            etiqueta.Papel.PosicaoInicial.Vertical.Pixels = 10;
            etiqueta.Papel.PosicaoInicial.Horizontal.Pixels = 20;
            etiqueta.Etiqueta.Altura.Pixels = 100;
            etiqueta.Etiqueta.Largura.Pixels = 200;
            etiqueta.Etiqueta.Margem.Cima.Pixels = 5;
            etiqueta.Etiqueta.Margem.Baixo.Pixels = 5;
            etiqueta.Etiqueta.Margem.Esquerda.Pixels = 3;

            // The next label starts after the first one plus its margins: vertically 10 + 100 + 5
            // + 5 = 120, horizontally 20 + 200 + 3 = 223, since no right margin is set.
            Assert.Equal(120, etiqueta.PosicaoProximaEtiqueta.Vertical.Pixels);
            Assert.Equal(223, etiqueta.PosicaoProximaEtiqueta.Horizontal.Pixels);
            // 297 is the A4 height in millimetres and 216 × 279 is the Letter size, so the default
            // paper gives the A4 height.
            Assert.Equal(297, etiqueta.Papel.ObterAlturaDoPapel());
            etiqueta.Papel.Tamanho = EnumTamanhoDePapelDeEtiqueta.LETTER;
            Assert.Equal(279, etiqueta.Papel.ObterAlturaDoPapel());
            Assert.Equal(216, etiqueta.Papel.ObterLarguraDoPapel());

            // The edit screen works on a clone: its margins and elements are the clone's own.
            etiqueta.Etiqueta.Elementos.Add(new EtiquetaElemento(EnumTipoDeElementoDeEtiqueta.Descrição, etiqueta.GUID));
            CadastroDeEtiquetaPersonalizada copia = etiqueta.Clonar();
            copia.Etiqueta.Margem.Cima.Pixels = 9;
            copia.Etiqueta.Elementos[0].TamanhoDaFonte = 20;
            copia.Etiqueta.Elementos[0].Posicao.Vertical.Pixels = 7;
            Assert.Equal(5, etiqueta.Etiqueta.Margem.Cima.Pixels);
            Assert.Equal(10, etiqueta.Etiqueta.Elementos[0].TamanhoDaFonte);
            Assert.Equal(0, etiqueta.Etiqueta.Elementos[0].Posicao.Vertical.Pixels);
        }

        private class Servidor
        {
            /// <summary>
            /// Reads the label list from the server's api/EtiquetaPersonalizada route and yields
            /// the GUID of each entry.
            /// </summary>
            public IEnumerable<string> Guids() =>
                Newtonsoft.Json.Linq.JArray.Parse(new System.Net.WebClient().DownloadString(Environment.GetEnvironmentVariable("JRSERVIDOR_URL") + "/api/EtiquetaPersonalizada")).Select(x => (string)x["GUID"]);
        }
    }
}
