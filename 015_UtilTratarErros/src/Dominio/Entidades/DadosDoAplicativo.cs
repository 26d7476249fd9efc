/*
 * Application name and version, copied into NomeAplicacao and VersaoDoSistema of every LogDeErro
 * the service builds.
 */
namespace UtilTratarErros.Dominio.Entidades
{
    public class DadosDoAplicativo
    {
        public DadosDoAplicativo(string nome, string versao)
        {
            Nome = nome;
            Versao = versao;
        }

        public string Nome { get; private set; }
        public string Versao { get; private set; }
    }
}
