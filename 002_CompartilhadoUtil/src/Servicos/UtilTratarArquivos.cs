/*
 * Static helpers for the local file system: existence checks, download, delete, move, copy,
 * rename, reading and writing text, zip extraction, version comparison, folder permissions and
 * starting programs. Many of the helpers that write call CriarPasta first, so the target folder
 * exists before anything is written into it. Several methods join paths by plain concatenation
 * (destino + name), so those destination folders must end with a backslash; CopiarArquivo and
 * ExtrairArquivoZip use Path.Combine instead. ExcluirPasta, MoverPasta and CopiarPasta recurse
 * into each subfolder before finishing the current level.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Security.AccessControl;
using System.Threading.Tasks;
using Compartilhado.Util;

namespace Compartilhado.Servicos
{
    public class UtilTratarArquivos
    {
        /// <summary>
        /// True when the path names either an existing file or an existing directory.
        /// </summary>
        public static bool ObterSeArquivoOUPastaExiste(string caminho)
        {
            return File.Exists(caminho) || Directory.Exists(caminho);
        }

        public static void BaixarArquivo(string url, string pastaDestino)
        {
            // The second argument is passed to DownloadFile as the full path of the file to write,
            // not as a folder.
            using (var client = new WebClient())
            {
                client.DownloadFile(url, pastaDestino);
            }
        }

        public static void ExcluirArquivo(string caminho)
        {
            // A missing file is ignored, and deletion errors reach the caller.
            try
            {
                if (File.Exists(caminho))
                    File.Delete(caminho);
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        public static async Task ExcluirPasta(string caminho)
        {
            if (Directory.Exists(caminho))
            {
                // Subfolders are removed depth first, so by the time this level is deleted it
                // holds only files.
                foreach (var direcotry in Directory.GetDirectories(caminho))
                {
                    await ExcluirPasta(direcotry);
                }

                // If the recursive delete throws IOException or UnauthorizedAccessException, it is
                // tried exactly once more, and a second failure propagates.
                try
                {
                    Directory.Delete(caminho, recursive: true);
                }
                catch (IOException)
                {
                    Directory.Delete(caminho, recursive: true);
                }
                catch (UnauthorizedAccessException)
                {
                    Directory.Delete(caminho, recursive: true);
                }

                // The one-millisecond delay runs once per removed folder, and an absent path
                // finishes without awaiting anything.
                await Task.Delay(1);
            }
        }

        /// <summary>
        /// Moves file by file instead of renaming the folder, merging into an existing destination
        /// and replacing same-named files through MoverArquivo; the emptied source folders are left
        /// behind, and a single-file origem is moved into the destino folder.
        /// </summary>
        public static async Task MoverPasta(string origem, string destino)
        {
            if (Directory.Exists(origem))
            {
                CriarPasta(destino);

                foreach (var folder in new DirectoryInfo(origem).GetDirectories())
                {
                    // For example, moving C:\a\ with subfolder b to D:\x\ recurses with D:\x\b\,
                    // so destino must end with a backslash for the joined path to be valid.
                    await MoverPasta(folder.FullName, destino + folder.Name + @"\");
                }

                foreach (var file in new DirectoryInfo(origem).GetFiles())
                {
                    MoverArquivo(file, destino);
                }
            }
            else if (File.Exists(origem))
            {
                var sourceFile = new FileInfo(origem);
                MoverArquivo(sourceFile, destino);
            }
        }

        public static void MoverPastaSimples(string origem, string destino)
        {
            try
            {
                // A missing origem does nothing, and errors from Directory.Move are passed to
                // TratarErro instead of reaching the caller. Such errors include a destino that
                // already exists or lies on another volume.
                if (Directory.Exists(origem))
                {
                    Directory.Move(origem, destino);
                }
            }
            catch (Exception e)
            {
                e.TratarErro();
            }
        }

        /// <summary>
        /// Works like MoverPasta but copies, so the source stays intact; same-named files in the
        /// destination are overwritten by CopiarArquivo.
        /// </summary>
        public static async Task CopiarPasta(string origem, string destino)
        {
            if (Directory.Exists(origem))
            {
                CriarPasta(destino);

                foreach (var folder in new DirectoryInfo(origem).GetDirectories())
                {
                    await CopiarPasta(folder.FullName, destino + folder.Name + @"\");
                }

                foreach (var file in new DirectoryInfo(origem).GetFiles())
                {
                    CopiarArquivo(file.FullName, destino);
                }
            }
            else if (File.Exists(origem))
            {
                var sourceFile = new FileInfo(origem);
                CopiarArquivo(sourceFile.FullName, destino);
            }
        }

        public static void MoverTodosOsArquivosDeUmaPastaParaOutra(string origem, string destino)
        {
            // Renames the whole folder in one step, so destino must not exist yet, and any
            // exception reaches the caller.
            Directory.Move(origem, destino);
        }

        public static void MoverArquivo(FileInfo origem, string destino)
        {
            CriarPasta(destino);

            // FileInfo.MoveTo refuses an existing target, so a same-named file in destino is
            // deleted first; the name is appended directly, so destino must end with a backslash.
            if (File.Exists(destino + origem.Name))
            {
                File.Delete(destino + origem.Name);
            }

            origem.MoveTo(destino + origem.Name);
        }


        /// <summary>
        /// Here destino is the full target file path, including its name, not a folder; the folder
        /// that holds it is created when missing.
        /// </summary>
        public static void RenomearArquivo(FileInfo origem, string destino)
        {
            CriarPasta(Path.GetDirectoryName(destino));

            if (File.Exists(destino))
            {
                File.Delete(destino);
            }

            origem.MoveTo(destino);
        }

        public static void MoverArquivo(string origem, string destino)
        {
            MoverArquivo(new FileInfo(origem), destino);
        }


        public static void CriarPasta(string caminho)
        {
            if (Directory.Exists(caminho))
                return;

            Directory.CreateDirectory(caminho);
        }

        public static void CopiarArquivo(string CaminhoCompletoComONomeDoArquivo, string pastaDestino)
        {
            CriarPasta(pastaDestino);

            if (File.Exists(CaminhoCompletoComONomeDoArquivo))
            {
                // The file name is the text after the last backslash, so C:\dados\nota.xml gives
                // nota.xml; with no backslash, LastIndexOf returns -1, the substring starts at 0
                // and the whole string is used. The copy overwrites an existing file.
                File.Copy(CaminhoCompletoComONomeDoArquivo, Path.Combine(pastaDestino, CaminhoCompletoComONomeDoArquivo.Substring(CaminhoCompletoComONomeDoArquivo.LastIndexOf('\\') + 1)), true);
            }
        }

        public static List<string> ObterLinhasDeUmArquivoDeTexto(string caminhoDoArquivo)
        {
            List<string> linhas = new List<string>();

            // Returns an empty list when nothing exists at the path; otherwise every line is read
            // into memory.
            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(caminhoDoArquivo))
            {
                foreach (string line in File.ReadLines(caminhoDoArquivo))
                    linhas.Add(line);
            }

            return linhas;
        }

        public static void CriarArquivoDeTexto(string caminho,string nome, List<string> linhas)
        {
            // A name without a dot gets .txt, so relatorio becomes relatorio.txt while dados.csv
            // keeps its extension; caminho is joined by concatenation and must end with a
            // backslash.
            if (!nome.Contains("."))
                nome += ".txt";

            UtilTratarArquivos.CriarPasta(caminho);

            if (UtilTratarArquivos.ObterSeArquivoOUPastaExiste(caminho + nome))
                UtilTratarArquivos.ExcluirArquivo(caminho + nome);

            StreamWriter vWriter = new StreamWriter(caminho + nome);

            linhas.ForEach(x => vWriter.WriteLine(x));

            // Flush and Close write out the buffered lines and release the file handle.
            vWriter.Flush();
            vWriter.Close();
        }


        public static List<FileInfo> ObterArquivosDeUmaPasta(string origem)
        {
            List<FileInfo> lista = new List<FileInfo>();
            if (Directory.Exists(origem))
            {
                // Only files directly inside the folder are listed, not those in subfolders; a
                // missing folder yields an empty list.
                lista = new DirectoryInfo(origem).GetFiles().ToList();
            }

            return lista;
        }

        /// <summary>
        /// True when the destination file is missing, when the source major version is higher, or when
        /// the major versions are equal and the source minor version is higher; otherwise false.
        /// </summary>
        public static bool ObterSeArquivoEhMaisAtualizado(FileInfo arquivo, string destino)
        {
            var result = false;

            destino += arquivo.Name;

            if (!File.Exists(destino))
                return true;

            if (FileVersionInfo.GetVersionInfo(arquivo.FullName).FileMajorPart < FileVersionInfo.GetVersionInfo(destino).FileMajorPart)
                return false;

            if (FileVersionInfo.GetVersionInfo(arquivo.FullName).FileMajorPart > FileVersionInfo.GetVersionInfo(destino).FileMajorPart)
                return true;

            if (FileVersionInfo.GetVersionInfo(arquivo.FullName).FileMinorPart > FileVersionInfo.GetVersionInfo(destino).FileMinorPart)
                return true;

            return result;
        }

        /// <summary>
        /// Extrai todo o conteúdo do zip para a pasta de destino (criada se faltar), substituindo
        /// arquivos que já existam.
        /// </summary>
        public static void ExtrairArquivoZip(string arquivoZip, string pastaDestino)
        {
            CriarPasta(pastaDestino);

            using (ZipArchive zip = ZipFile.OpenRead(arquivoZip))
            {
                foreach (ZipArchiveEntry entrada in zip.Entries)
                {
                    string destino = Path.Combine(pastaDestino, entrada.FullName);

                    // An entry with an empty Name is a directory entry whose FullName ends in a
                    // slash, so only the folder is created.
                    if (string.IsNullOrEmpty(entrada.Name))
                    {
                        CriarPasta(destino);
                        continue;
                    }

                    // The parent folder is created for every file because an archive need not list
                    // directory entries before its files, or at all.
                    CriarPasta(Path.GetDirectoryName(destino));
                    entrada.ExtractToFile(destino, true);
                }
            }
        }

        /// <summary>
        /// Dá controle total da pasta (e do que estiver nela) ao usuário ou grupo do Windows.
        /// </summary>
        public static void CriarPermissaoNaPasta(string usuario, string pasta)
        {
            CriarPasta(pasta);

            DirectoryInfo diretorio = new DirectoryInfo(pasta);
            DirectorySecurity seguranca = diretorio.GetAccessControl();
            // ContainerInherit and ObjectInherit carry the rule down to subfolders and files, and
            // PropagationFlags.None also keeps it on the folder itself; the rule is added to the
            // existing access list rather than replacing it.
            seguranca.AddAccessRule(new FileSystemAccessRule(usuario, FileSystemRights.FullControl,
                InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow));
            diretorio.SetAccessControl(seguranca);
        }

        public static void ExecutarPrograma(string caminho, string argumentos, bool aguardarFinalizar)
        {
            // UseShellExecute lets caminho also be a document or URL, which opens in its
            // associated program; Process.Start can then return null when no new process starts,
            // and the null-conditional wait allows for that.
            Process processo = Process.Start(new ProcessStartInfo(caminho, argumentos) { UseShellExecute = true });

            if (aguardarFinalizar)
                processo?.WaitForExit();
        }
    }
}
