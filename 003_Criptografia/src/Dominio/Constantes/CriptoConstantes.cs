/*
 * Shared constants: an encryption key, the connection file's name and default folder, and a
 * default connection string.
 */
namespace Criptografia.Dominio.Constantes
{
    class CriptoConstantes
    {
        public const string ChaveCripto = "KEY_HERE";
        public const string NomeDoArquivoDoBanco = "ConexaoODBC.txt";
        public const string CaminhoPadrao = @".\";
        public const string ConexaoPadrao = "nome=RALTERO;server=localhost;Uid=root;Pwd=SENHA_AQUI;port=3306;database=raltero;Connection Timeout=30";
    }
}
