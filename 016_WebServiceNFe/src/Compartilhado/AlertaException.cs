using System;

namespace WebServiceNFe.Compartilhado {
    //Classe da exceção
    public class AlertaException : ApplicationException {
        //construtor da classe que chama o construtor da sua classe base
        //passando o erro para a mesma
        public AlertaException(string message) : base(message) {

        }

    }

}
