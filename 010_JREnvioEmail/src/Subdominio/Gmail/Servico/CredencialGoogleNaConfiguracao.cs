using System.Threading.Tasks;
using Google.Apis.Json;
using Google.Apis.Util.Store;
using JREnvioEmail.Dominio.Entidades;

namespace EnvioEmailAPIGmail.Servico
{
    /// <summary>
    /// Keeps the Google account's token in the e-mail settings (apigmail_appdata) instead of a file,
    /// so it is saved with them; one account per company.
    /// </summary>
    public class CredencialGoogleNaConfiguracao : IDataStore
    {
        private readonly EmailConfiguracao _configuracao;

        public CredencialGoogleNaConfiguracao(EmailConfiguracao configuracao)
        {
            _configuracao = configuracao;
        }

        public Task StoreAsync<T>(string key, T value)
        {
            _configuracao.AdicionarCredencialDoCliente(NewtonsoftJsonSerializer.Instance.Serialize(value));
            return Task.CompletedTask;
        }

        public Task DeleteAsync<T>(string key) => ClearAsync();

        public Task<T> GetAsync<T>(string key)
        {
            if (string.IsNullOrWhiteSpace(_configuracao.CredencialDoCliente))
                return Task.FromResult(default(T));

            return Task.FromResult(NewtonsoftJsonSerializer.Instance.Deserialize<T>(_configuracao.CredencialDoCliente));
        }

        public Task ClearAsync()
        {
            _configuracao.AdicionarCredencialDoCliente("");
            return Task.CompletedTask;
        }
    }
}
