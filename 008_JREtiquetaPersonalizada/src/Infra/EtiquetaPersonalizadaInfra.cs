/*
 * Reads and writes label records and their elements through the inherited connection, building SQL
 * text with the values embedded and single quotes doubled by EscaparAspas. A label is saved as one
 * statement for its row followed by one per element. The label row becomes an insert or an update
 * according to its EhNovo flag, while each element is checked by a query on its label GUID and
 * type. Reads return labels with empty element lists, so elements are loaded separately by GUID.
 */
using BancoDeDados.Dominio.Entidades;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using JR_EtiquetaPersonalizada.Dominio.Entidades;
using BancoDeDados.Dominio.Interfaces;
using JR_EtiquetaPersonalizada.Dominio.Enumeraveis;
using JR_EtiquetaPersonalizada.Infra.Helpers;
using JR_EtiquetaPersonalizada.Util;
using JR_EtiquetaPersonalizada.Dominio.Filtros;

namespace JR_EtiquetaPersonalizada.Infra
{
    public class EtiquetaPersonalizadaInfra : BaseInfraODBC
    {
        public EtiquetaPersonalizadaInfra(IConexaoBancoDeDados conexaoBanco)
            : base(conexaoBanco)
        { }

        internal void SalvarElemento(EtiquetaElemento etiquetaElemento)
        {
            _conexaoBanco.Update(ObterConsultaParaSalvarCadastroDeEtiquetaPersonalizadaElemento(etiquetaElemento));
        }

        private string ObterConsultaParaSalvarCadastroDeEtiquetaPersonalizadaElemento(EtiquetaElemento elemento)
        {
            // Elements are matched by label GUID and Tipo, not by Id, so this code never inserts a
            // second row for the same pair.
            bool EhNovo = ObterSeOElementoEhNovo(elemento);

            string consulta = EhNovo ? "Insert into " : "update ";

            // Positions and sizes go in as twips and Tipo as its enum name, the same forms the
            // DataRow constructor parses back.
            consulta += $" etiquetapersonalizada_elemento set " +
                $"Tipo = '{elemento.Tipo}', " +
                $"Etiquetapersonalizada_GUID = '{elemento.EtiquetapersonalizadaGUID.EscaparAspas()}', " +
                $"NomeDaFonte = '{elemento.NomeDaFonte.EscaparAspas()}', " +
                $"TamanhoDaFonte = {elemento.TamanhoDaFonte}, " +
                $"Ativo = {Convert.ToInt32(elemento.Ativo)}, " +
                $"HabilitadoQuebraDeLinha = {elemento.HabilitadoQuebraDeLinha}, " +
                $"Posicao_Vertical = {elemento.Posicao.Vertical.Twips}, " +
                $"Posicao_Horizontal = {elemento.Posicao.Horizontal.Twips} " +
                $",Altura = {elemento.Altura.Twips}, " +
                $"Largura = {elemento.Largura.Twips} ";

            // Example: an existing element of type T on label G ends with where
            // Etiquetapersonalizada_GUID ='G' and tipo='T', so the update changes every row with
            // that pair.
            consulta += EhNovo ? ";" :
                $" where Etiquetapersonalizada_GUID ='{elemento.EtiquetapersonalizadaGUID.EscaparAspas()}' and tipo='{elemento.Tipo}'";

            return consulta;
        }

        private bool ObterSeOElementoEhNovo(EtiquetaElemento elemento)
        {
            string consulta = $"select * from etiquetapersonalizada_elemento where Etiquetapersonalizada_GUID ='{elemento.EtiquetapersonalizadaGUID.EscaparAspas()}' and tipo='{elemento.Tipo}'";

            return _conexaoBanco.Select(consulta).Rows.Count.Equals(0);
        }

        public IEnumerable<CadastroDeEtiquetaPersonalizada> ObterCadastroDeEtiquetasPersonalizadas(FiltroDeEtiquetaElemento filtro)
        {
            List<CadastroDeEtiquetaPersonalizada> resultado = new List<CadastroDeEtiquetaPersonalizada>();


            string consulta = "select * from etiquetapersonalizada";

            consulta += filtro.ObterFiltroDeConsulta();

            DataTable cadastros = _conexaoBanco.Select(consulta);

            foreach (DataRow item in cadastros.Rows)
            {
                // Each record's Etiqueta.Elementos stays empty here; pair this with
                // ObterElementosDaEtiqueta and DefinirElementos to get the items.
                resultado.Add(new CadastroDeEtiquetaPersonalizada(item));
            }

            return resultado;
        }

        public IEnumerable<EtiquetaElemento> ObterElementosDaEtiqueta(string GUID)
        {
            List<EtiquetaElemento> resultado = new List<EtiquetaElemento>();

            string consulta = "select * from etiquetapersonalizada_elemento where Etiquetapersonalizada_GUID ='" + GUID.EscaparAspas() + "' ;";

            DataTable cadastros = _conexaoBanco.Select(consulta);

            foreach (DataRow item in cadastros.Rows)
            {
                // Parsed with ignoreCase only to pick the class: barcode rows become
                // EtiquetaCodigoDeBarras and the rest become plain EtiquetaElemento.
                EnumTipoDeElementoDeEtiqueta tipo = (EnumTipoDeElementoDeEtiqueta)Enum.Parse(typeof(EnumTipoDeElementoDeEtiqueta), string.Format("{0}", item["Tipo"]), true);

                resultado.Add(tipo == EnumTipoDeElementoDeEtiqueta.Código_De_Barras ?
                    new EtiquetaCodigoDeBarras(item) :
                    new EtiquetaElemento(item));
            }

            return resultado;
        }

        public void SalvarCadastroDeEtiquetasPersonalizadas(CadastroDeEtiquetaPersonalizada cadastroEtiqueta)
        {
            try
            {
                // Building the statements runs one select per element to decide between insert and
                // update, and this happens before OpenConnection; only the writes share the opened
                // connection.
                List<string> querys = ObterConsultaParaSalvarCadastroDeEtiqueta(cadastroEtiqueta);

                _conexaoBanco.OpenConnection();

                querys.ForEach(x => _conexaoBanco.UpdateSemAbrirConexao(x));
            }
            finally
            {
                // This runs even when a statement throws, so the connection is not left open;
                // statements already run are not undone by this code.
                _conexaoBanco.CloseConnection();
            }
        }

        public void SalvarCadastroDeEtiquetasPersonalizadas(List<CadastroDeEtiquetaPersonalizada> cadastroEtiqueta)
        {
            try
            {
                List<string> querys = new List<string>();

                // The statements for all labels are built first, in list order, each label's row
                // followed by its elements, and then run on one connection.
                cadastroEtiqueta.ForEach(x => querys.AddRange(ObterConsultaParaSalvarCadastroDeEtiqueta(x)));

                _conexaoBanco.OpenConnection();

                querys.ForEach(x => _conexaoBanco.UpdateSemAbrirConexao(x));
            }
            finally
            {
                _conexaoBanco.CloseConnection();
            }
        }

        private string ObterConsultaParaSalvarCadastroDeEtiquetaPersonalizada(CadastroDeEtiquetaPersonalizada cadastroEtiqueta)
        {
            string resultado = cadastroEtiqueta.EhNovo ? "Insert into " : "update ";

            // Dates are written as text, to the second. DataCriacao is rewritten on update too,
            // and DataModificacao is stored as the object holds it, so the caller must refresh it.
            resultado += $" etiquetapersonalizada set Nome = '{cadastroEtiqueta.Nome.EscaparAspas()}', " +
                $"Guid = '{cadastroEtiqueta.GUID.EscaparAspas()}', " +
                $"DataCriacao = '{cadastroEtiqueta.DataCriacao:yyyy-MM-dd HH:mm:ss}', " +
                $"DataModificacao = '{cadastroEtiqueta.DataModificacao:yyyy-MM-dd HH:mm:ss}', " +
                $"Tamanho = '{cadastroEtiqueta.Papel.Tamanho}', " +
                $"Ativo = {Convert.ToInt32(cadastroEtiqueta.Ativo)}, " +
                $"QuantidadeDeLinhas = {cadastroEtiqueta.Papel.QuantidadeDeLinhas}, " +
                $"QuantidadeDeColunas = {cadastroEtiqueta.Papel.QuantidadeDeColunas}, " +
                $"PosicaoInicial_Horizontal = {cadastroEtiqueta.Papel.PosicaoInicial.Horizontal.Twips}, " +
                $"PosicaoInicial_Vertical = {cadastroEtiqueta.Papel.PosicaoInicial.Vertical.Twips}, " +
                $"PosicaoMaxima_Horizontal = {cadastroEtiqueta.Papel.PosicaoMaxima.Horizontal.Twips}, " +
                $"PosicaoMaxima_Vertical = {cadastroEtiqueta.Papel.PosicaoMaxima.Vertical.Twips}, " +
                $"Altura = {cadastroEtiqueta.Etiqueta.Altura.Twips}, " +
                $"Largura = {cadastroEtiqueta.Etiqueta.Largura.Twips}, " +
                $"MargemEsquerda = {cadastroEtiqueta.Etiqueta.Margem.Esquerda.Twips}," +
                $"MargemCima={cadastroEtiqueta.Etiqueta.Margem.Cima.Twips}," +
                $"MargemDireita={cadastroEtiqueta.Etiqueta.Margem.Direita.Twips}," +
                $"MargemBaixo={cadastroEtiqueta.Etiqueta.Margem.Baixo.Twips}";

            // Existing labels are matched by Guid, so the record's Id is neither written nor used.
            resultado += cadastroEtiqueta.EhNovo ? ";" :
                $" where Guid='{cadastroEtiqueta.GUID.EscaparAspas()}'";
            return resultado;
        }

        private List<string> ObterConsultaParaSalvarCadastroDeEtiqueta(CadastroDeEtiquetaPersonalizada cadastroEtiqueta)
        {
            // The label's own statement goes first, then one statement per element in list order.
            List<string> resultado = new List<string> {
                ObterConsultaParaSalvarCadastroDeEtiquetaPersonalizada(cadastroEtiqueta)
            };

            foreach (EtiquetaElemento etiquetaElemento in cadastroEtiqueta.Etiqueta.Elementos)
            {
                resultado.Add(
                    ObterConsultaParaSalvarCadastroDeEtiquetaPersonalizadaElemento(etiquetaElemento)
                 );
            }

            return resultado;
        }

        internal void SalvarListaDeCadastroDeEtiquetas(IEnumerable<CadastroDeEtiquetaPersonalizada> etiquetasTemporariasSalvas)
        {
            var etiquetas = etiquetasTemporariasSalvas.ToList();
            var etiquetasCadastradas =
                ObterCadastroDeEtiquetasPersonalizadas(new FiltroDeEtiquetaElemento(EnumEstatusDoCadastro.Todos))
                .Select(x => x.GUID).ToList();

            foreach (var item in etiquetas)
            {
                // Sets the flag on the caller's objects, since ToList copies references. Example:
                // with stored GUIDs A and B and a list of B and C, B is updated and C inserted.
                item.EhNovo = !etiquetasCadastradas.Contains(item.GUID);
            }

            SalvarCadastroDeEtiquetasPersonalizadas(etiquetas);
        }
    }
}
