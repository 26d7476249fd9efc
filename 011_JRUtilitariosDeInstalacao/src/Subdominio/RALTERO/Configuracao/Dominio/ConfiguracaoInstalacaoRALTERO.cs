namespace JRUtilitariosDeInstalacao.Subdominio.RALTERO.Configuracao.Dominio
{
    /// <summary>
    /// Choices of the RALTERO install window; a station (EhEstacao) uses the server's database, so
    /// no database is created on it.
    /// </summary>
    public class ConfiguracaoInstalacaoRALTERO
    {
        public ConfiguracaoInstalacaoRALTERO(bool instalarMysql, bool instalarHeidiSql, bool instalarDoro, bool instalarAnydesk, bool ehEstacao)
        {
            InstalarMysql = instalarMysql;
            InstalarHeidiSql = instalarHeidiSql;
            InstalarDoro = instalarDoro;
            InstalarAnydesk = instalarAnydesk;
            EhEstacao = ehEstacao;
        }

        public bool InstalarMysql { get; private set; }
        public bool InstalarHeidiSql { get; private set; }
        public bool InstalarDoro { get; private set; }
        public bool InstalarAnydesk { get; private set; }
        public bool EhEstacao { get; private set; }
    }
}
