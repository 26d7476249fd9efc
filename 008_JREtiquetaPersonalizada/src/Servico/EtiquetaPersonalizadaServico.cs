/*
 * Sits between the windows and two back ends: local reads and writes go to the Infra object, and
 * server traffic goes to the GSNAPI client. Lists coming from a grid arrive as a non-generic
 * IEnumerable and are cast to IEnumerable<CadastroDeEtiquetaPersonalizada>. Callers must therefore
 * bind lists of that type. The Selecionado flag on each registration decides which rows the bulk
 * status, mark and send operations touch.
 */
using JR_EtiquetaPersonalizada.Dominio.Entidades;
using JR_EtiquetaPersonalizada.Dominio.Enumeraveis;
using JR_EtiquetaPersonalizada.Dominio.Filtros;
using JR_EtiquetaPersonalizada.Infra;
using JR_EtiquetaPersonalizada.Subdominios.GSNAPI.Servico;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace JR_EtiquetaPersonalizada.Servico
{
    public class EtiquetaPersonalizadaServico
    {
        private readonly EtiquetaPersonalizadaInfra _infra;
        private readonly GSNAPIServico _api;

        public EtiquetaPersonalizadaServico(EtiquetaPersonalizadaInfra infra)
        {
            _infra = infra;
            // The API client is built here rather than passed in, so each instance of this service
            // owns its own HTTP client.
            _api = new GSNAPIServico();
        }

        internal IEnumerable<CadastroDeEtiquetaPersonalizada> ObterListaDeEtiquetas(FiltroDeEtiquetaElemento filtro) =>
            _infra.ObterCadastroDeEtiquetasPersonalizadas(filtro);

        internal void SalvarCadastroDeEtiqueta(CadastroDeEtiquetaPersonalizada etiqueta) =>
            _infra.SalvarCadastroDeEtiquetasPersonalizadas(etiqueta);

        internal void DefinirEstatusDoCadastroDeEtiquetas(IEnumerable itemsSource, bool ativar)
        {
            // Only the marked registrations are changed, and each one is saved with its own call.
            foreach (CadastroDeEtiquetaPersonalizada etiqueta in ((IEnumerable<CadastroDeEtiquetaPersonalizada>)itemsSource).Where(x => x.Selecionado))
            {
                etiqueta.Ativo = ativar;
                _infra.SalvarCadastroDeEtiquetasPersonalizadas(etiqueta);
            }
        }

        internal IEnumerable MarcarTodaAListaDeEtiquetas(IEnumerable itemsSource, bool selecionar)
        {
            // ToList builds a new list over the same registration objects. The flags are set on
            // those objects, and returning a new instance gives the grid a different ItemsSource
            // to bind.
            var items = ((IEnumerable<CadastroDeEtiquetaPersonalizada>)itemsSource).ToList();
            items.ForEach(x => x.Selecionado = selecionar);
            return items;
        }

        internal IEnumerable<EtiquetaElemento> ObterElementosDaEtiqueta(string gUID) =>
            _infra.ObterElementosDaEtiqueta(gUID);

        internal EtiquetaElemento ObterEtiquetaElemento(EtiquetaElemento elementoSelecionado)
        {
            // Looks for an element of the same Tipo already stored for this label's GUID and takes
            // the first one found.
            EtiquetaElemento etiqueta = _infra.ObterElementosDaEtiqueta(elementoSelecionado.EtiquetapersonalizadaGUID)
                .Where(x => x.Tipo == elementoSelecionado.Tipo)
                    .ToList().FirstOrDefault();
            if (etiqueta != null)
            {
                // When a match exists and the user answers Yes, the stored element is reactivated,
                // saved and returned in place of the selected one.
                if (MessageBox.Show("Existe uma configuração dessa propriedade DESATIVADA, deseja REATIVAR ela?", "Aviso", MessageBoxButton.YesNo, MessageBoxImage.Information) == MessageBoxResult.Yes)
                {
                    etiqueta.Ativo = true;
                    _infra.SalvarElemento(etiqueta);
                    return etiqueta;
                }
            }
            // Reached when no match exists or the user answers No. The selected element is saved
            // and EhTemporario is cleared only after the save call returns.
            _infra.SalvarElemento(elementoSelecionado);
            elementoSelecionado.EhTemporario = false;
            return elementoSelecionado;
        }


        internal EtiquetaElemento ObterNovoEtiquetaElemento(EnumTipoDeElementoDeEtiqueta selectedItem, string guid)
        {
            // Bar codes get the EtiquetaCodigoDeBarras subtype; every other element type gets the
            // base class.
            if (selectedItem != EnumTipoDeElementoDeEtiqueta.Código_De_Barras)
                return new EtiquetaElemento(selectedItem, guid);

            return new EtiquetaCodigoDeBarras(selectedItem, guid);
        }

        internal void DesativarElemento(EtiquetaElemento elemento)
        {
            // An element whose Id is 0 is returned untouched and nothing is written.
            if (elemento.Id.Equals(0))
                return;

            elemento.Ativo = false;
            _infra.SalvarElemento(elemento);
        }

        internal void BaixarListaDeCadastroDeEtiquetas()
        {
            // If no server answers, the client throws before anything is saved locally.
            var lista = _api.ObterListaDeCadastrosDeEtiquetasPersonalizadas();
            _infra.SalvarListaDeCadastroDeEtiquetas(lista);
        }

        internal void EnviarListaDeCadastroDeEtiquetas(IEnumerable itemsSource)
        {
            var items = ((IEnumerable<CadastroDeEtiquetaPersonalizada>)itemsSource).Where(x => x.Selecionado).ToList();
            // Before posting, each selected registration has its stored elements loaded by GUID
            // and set on its Etiqueta. This costs one Infra query per row.
            items.ForEach(x => x.Etiqueta.DefinirElementos(_infra.ObterElementosDaEtiqueta(x.GUID).ToList()));
            _api.EnviarListaDeCadastrosDeEtiquetasPersonalizadas(items);

        }
    }
}
