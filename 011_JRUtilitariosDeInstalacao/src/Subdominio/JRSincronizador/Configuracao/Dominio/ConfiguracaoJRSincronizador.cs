/*
 * Immutable value object for the sincronizador endpoint: only the constructors set server, port
 * and path, and URL combines them into an address.
 */
using Compartilhado.Util;
using UtilTratarErros.Dominio.Entidades;

namespace JRUtilitariosDeInstalacao.Subdominio.JRSincronizador.Configuracao.Dominio
{
    public class ConfiguracaoJRSincronizador
    {
        public string Servidor { get; private set; }
        public string Porta { get; private set; }
        public string Caminho { get; private set; }
        public string URL => $"http{(Porta.Equals("44397") ? "s" : "")}://{Servidor}:{Porta}{Caminho}";


        private const string CaminhoDaAPI = @"/api/v1/";
        /// <summary>
        /// Default used when no configuration file can be read.
        /// </summary>
        public ConfiguracaoJRSincronizador()
        {
            Servidor = "localhost";
            Porta = "9595";
            Caminho = CaminhoDaAPI;
        }

        /// <summary>
        /// Used by the dialog; the path always takes the API default.
        /// </summary>
        public ConfiguracaoJRSincronizador(string servidor, string porta)
        {
            Servidor = servidor;
            Porta = porta;
            Caminho = CaminhoDaAPI;
        }
        public ConfiguracaoJRSincronizador(string servidor, string porta, string caminho)
        {
            Servidor = servidor;
            Porta = porta;
            Caminho = caminho;
        }

        /// <summary>
        /// Signals failure by throwing RetornoErro instead of returning a value. Server is checked
        /// first, then port. "12a" fails the digit check, but there is no range check, so "99999"
        /// passes. Caminho is not validated.
        /// </summary>
        public void EhValida()
        {
            if(string.IsNullOrEmpty(Servidor))
                throw new RetornoErro("Servidor não está preenchido");
            if(string.IsNullOrEmpty(Porta))
                throw new RetornoErro("Porta não está preenchida");
            foreach(var caractere in Porta)
                if(!char.IsDigit(caractere))
                    throw new RetornoErro("Porta não é válida, digite apenas números");

        }
    }
}
