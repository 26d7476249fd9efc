/*
 * Client details that AdaptadorLogErro copies one field at a time into a LogDeErro when a client
 * is supplied to the service.
 */
namespace UtilTratarErros.Dominio.Entidades
{
    public class ClienteLog
    {
        /// <summary>
        /// Arguments are stored as given, with no checks. Any of them may be null, and a null value
        /// is left out of the JSON that ApiLogInfra sends.
        /// </summary>
        public ClienteLog(string clienteNomeFantasia, string clienteRazaoSocial, string clienteCidade, string clienteCnpjCpf, string clienteInscricaoEstadual, string codigoPaf, string serialImpressora)
        {
            ClienteNomeFantasia = clienteNomeFantasia;
            ClienteRazaoSocial = clienteRazaoSocial;
            ClienteCidade = clienteCidade;
            ClienteCnpjCpf = clienteCnpjCpf;
            ClienteInscricaoEstadual = clienteInscricaoEstadual;
            CodigoPaf = codigoPaf;
            SerialImpressora = serialImpressora;
        }

        /// <summary>
        /// The setters are private, so values are fixed once the constructor has run.
        /// </summary>
        public string ClienteNomeFantasia { get; private set; }
        public string ClienteRazaoSocial { get; private set; }
        public string ClienteCidade { get; private set; }
        public string ClienteCnpjCpf { get; private set; }
        public string ClienteInscricaoEstadual { get; private set; }
        public string CodigoPaf { get; private set;  }
        public string SerialImpressora { get; private set; }
    }
}
