/*
 * Asks NfseService for a lot's RPS situation, passing the request and credentials through and
 * returning the service's reply as is.
 */
using System.Web.Services.Protocols;
using NFSE.Controllers.Publica;
using NFSE.Servicos;

namespace NFSE.Controllers {
    public class ConsultarRps {

        public ConsultarSituacaoLoteRpsResposta ConsultarLoteRps(ConsultarSituacaoLoteRpsEnvio consultar, ddDuasStrings credenciais) {
            
            NfseService ws = new NfseService();

            return ws.ConsultarSituacaoLoteRps(consultar, credenciais);

        }

    }

}
