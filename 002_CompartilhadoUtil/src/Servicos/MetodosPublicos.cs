using Compartilhado.Dominio.Enumeraveis;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;

namespace Compartilhado.Servicos
{
    /// <summary>
    /// Métodos de instalação usados pelos utilitários: execução de programas e instaladores,
    /// fontes, atalhos e informações do Windows.
    /// </summary>
    public static class MetodosPublicos
    {
        [DllImport("gdi32.dll")]
        private static extern int AddFontResource(string lpFileName);

        public static bool ObterSeEhWindows7()
        {
            var versao = Environment.OSVersion.Version;
            return Environment.OSVersion.Platform == PlatformID.Win32NT && versao.Major == 6 && versao.Minor == 1;
        }

        public static bool ObterSeTemInternet()
        {
            return NetworkInterface.GetIsNetworkAvailable();
        }

        public static void ExecutarPrograma(string caminho) => ExecutarPrograma(caminho, "");

        public static void ExecutarPrograma(string caminho, string argumentos) => UtilTratarArquivos.ExecutarPrograma(caminho, argumentos, true);

        public static void InstalarSoftware(TipoInstalacao tipo, string caminho, string argumentos)
        {
            if (tipo == TipoInstalacao.MSI)
                UtilTratarArquivos.ExecutarPrograma("msiexec", $"/i \"{caminho}\" /qn {argumentos}".Trim(), true);
            else
                ExecutarPrograma(caminho, argumentos);
        }

        /// <summary>
        /// Copia a fonte para a pasta de fontes do Windows e a registra para todos os usuários.
        /// </summary>
        public static void RegistrarFonte(FileInfo fonte)
        {
            string destino = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), fonte.Name);
            if (!File.Exists(destino))
                fonte.CopyTo(destino);

            AddFontResource(destino);
            using (var chave = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\Fonts", true))
                chave?.SetValue(Path.GetFileNameWithoutExtension(fonte.Name) + " (TrueType)", fonte.Name);
        }

        /// <summary>
        /// Cria na área de trabalho um atalho "nome" que abre o executável com o ícone dado.
        /// </summary>
        public static void AdicionarAtalhoNoWindows(string nome, string executavel, string icone)
        {
            string areaDeTrabalho = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory);
            UtilTratarArquivos.CriarArquivoDeTexto(areaDeTrabalho + Path.DirectorySeparatorChar, nome + ".url", new List<string>
            {
                "[InternetShortcut]",
                "URL=file:///" + executavel.Replace('\\', '/'),
                "WorkingDirectory=" + Path.GetDirectoryName(executavel),
                "IconFile=" + icone,
                "IconIndex=0"
            });
        }
    }
}
