using System;
using System.IO;
using System.Reflection;
using WebServiceNFe.Dominio;

namespace WebServiceNFe
{
    /// <summary>
    /// Registro de erros da empresa: cada mensagem é acrescentada, com data e hora, ao arquivo
    /// DownloadXML\Erros.log ao lado do executável.
    /// </summary>
    public class JRLogController
    {
        private readonly Empresa _empresa;

        public JRLogController(Empresa empresa)
        {
            _empresa = empresa;
        }

        public void EnviarErro(string mensagem)
        {
            string pasta = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + "\\DownloadXML";
            if (!Directory.Exists(pasta)) Directory.CreateDirectory(pasta);
            File.AppendAllText(pasta + "\\Erros.log",
                DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") + " - " + _empresa?.Cnpj + " " + _empresa?.Nome + Environment.NewLine + mensagem + Environment.NewLine);
        }
    }
}
