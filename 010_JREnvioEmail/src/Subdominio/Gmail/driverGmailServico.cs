/*
 * Wraps the Google Drive v3 API for e-mail attachments. Files are kept in a Drive folder named
 * Anexos de email, which is created when first needed. Each file is uploaded with progress
 * reporting, shared as readable by anyone with the link, and returned as a view URL. Per-upload
 * state lives in fields (file id, folder id, byte counts), so each step of SubirArquivoDeAnexo
 * relies on the earlier ones, and two uploads on one instance would overwrite each other's values.
 * The API and batch addresses can be redirected with the DRIVE_URL environment variable.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Google.Apis.Auth.OAuth2;
using Google.Apis.Drive.v3;
using Google.Apis.Drive.v3.Data;
using Google.Apis.Http;
using Google.Apis.Requests;
using Google.Apis.Services;
using Google.Apis.Upload;
using MimeTypes;
using File = Google.Apis.Drive.v3.Data.File;

namespace JREnvioEmail.Subdominio.Gmail
{
    public class DriverGmailServico : IDisposable
    {
        const string CaminhoDoDiretorioPadrao = "Anexos de email";
        DriveService Servico;

        /// <summary>
        /// Truncated percentage of bytes sent, so 512 of 2048 bytes gives 25; tamanhoDoArquivo
        /// starts at 1, so the value is 0 before any upload instead of a division by zero.
        /// </summary>
        public double Porcentagem => Math.Truncate((progresso / tamanhoDoArquivo) * 100);

        /// <summary>
        /// Id of the Drive file that matches the current upload's name, or empty; when it is empty,
        /// SubirArquivo creates a file instead of updating one.
        /// </summary>
        string idArquivo = string.Empty;
        double tamanhoDoArquivo = 1d;
        double progresso = 0d;
        /// <summary>
        /// Id of the attachment folder, set by VerificarDiretorioPadrao and used both as the upload
        /// parent and as the list filter.
        /// </summary>
        string chaveDoDiretorio = "";
        /// <summary>
        /// Batch endpoint, possibly redirected, set once in ObterServico.
        /// </summary>
        string enderecoDoLote;

        public DriverGmailServico(UserCredential credenciais)
        {
            Servico = ObterServico(credenciais);
        }

        public string SubirArquivoDeAnexo(string caminhoArquivo)
        {
            // The order matters. The folder id must be known before the upload. The first lookup
            // decides between creating a file and replacing a same-named one. The second lookup
            // picks up the id of a newly created file, which the create path does not store.
            VerificarDiretorioPadrao();

            ProcurarArquivoId(caminhoArquivo);

            SubirArquivo(caminhoArquivo);

            ProcurarArquivoId(caminhoArquivo);
            // The file is then also placed in the folder, which matters when an existing file
            // found elsewhere was updated, and it is made public before its link is returned.
            AdicionarArquivoNoDiretorioPadrao(idArquivo);
            PermitirAcessoDeArquivo();

            return "https://drive.google.com/file/d/" + idArquivo + "/view?usp=sharing";
        }

        public IEnumerable<File> ObterListaDeArquivosNoDiretorioPrincipal()
        {
            VerificarDiretorioPadrao();
            return ObterItensNoGoogleDrive(chaveDaPastaGmail: chaveDoDiretorio);
        }


        void PermitirAcessoDeArquivo()
        {
            // The anyone type with the reader role lets whoever has the link view the file.
            var body = new Permission() { Type = "anyone", Role = "reader" };

            // The single permission request goes through a batch sent to enderecoDoLote, so
            // DRIVE_URL redirection applies here too. An error in the response is raised from the
            // callback, and Wait blocks until the batch finishes.
            var batch = new BatchRequest(Servico, enderecoDoLote);
            BatchRequest.OnResponse<Permission> callback = delegate (
                           Permission permission,
                           RequestError error,
                           int index,
                           System.Net.Http.HttpResponseMessage message)
            {
                if (error != null)
                    throw new Exception(error.Message);
            };

            var requestpermissao = Servico.Permissions.Create(body, idArquivo);
            requestpermissao.Fields = "id";
            batch.Queue(requestpermissao, callback);
            var tasks = batch.ExecuteAsync();
            tasks.Wait();
        }

        private void SubirArquivo(string caminhoArquivo)
        {
            // Reset so Porcentagem starts from zero for each file; the stream length then becomes
            // the denominator.
            progresso = 0;

            using (FileStream stream = new FileStream(caminhoArquivo, FileMode.Open, FileAccess.Read))
            {
                tamanhoDoArquivo = stream.Length;

                var body = new File();
                body.Name = Path.GetFileName(caminhoArquivo);
                // The MIME type comes from the extension, so .pdf gives application/pdf.
                body.MimeType = MimeTypeMap.GetMimeType(Path.GetExtension(caminhoArquivo));

                ResumableUpload<File, File> request;
                if (string.IsNullOrEmpty(idArquivo))
                {
                    // Drive takes parents only on create; an update adds them with addParents.
                    body.Parents = new List<string>() { chaveDoDiretorio };
                    request = Servico.Files.Create(body, stream, body.MimeType);
                }
                else
                    request = Servico.Files.Update(body, idArquivo, stream, body.MimeType);

                // Progress events update progresso, which ProgressoDoUpload reads from another
                // thread through Porcentagem.
                request.ProgressChanged += Request_ProgressChanged;

                request.Upload();
            }
        }

        void AdicionarArquivoNoDiretorioPadrao(string id)
        {
            // A null body changes no metadata; only the addParents parameter links the file to the
            // folder.
            var request = Servico.Files.Update(null, id);
            request.AddParents = chaveDoDiretorio;
            request.Execute();
        }

        private void Request_ProgressChanged(IUploadProgress obj)
        {
            progresso = obj.BytesSent;
        }

        private DriveService ObterServico(UserCredential credenciais)
        {
            var initializer = new BaseClientService.Initializer()
            {
                HttpClientInitializer = credenciais
            };

            // A first DriveService is built only to read the library's default base URI, which is
            // then rewritten and used for the real service. The batch URI is rewritten the same
            // way and kept for PermitirAcessoDeArquivo.
            initializer.BaseUri = ApontarParaODriveLocal(new DriveService(initializer).BaseUri);
            var servico = new DriveService(initializer);
            enderecoDoLote = ApontarParaODriveLocal(servico.BatchUri);
            return servico;
        }

        /// <summary>
        /// DRIVE_URL, when set, replaces the scheme, host and port of a Google API address (Drive, Gmail); the path stays.
        /// </summary>
        internal static string ApontarParaODriveLocal(string endereco)
        {
            var enderecoDrive = Environment.GetEnvironmentVariable("DRIVE_URL");
            if (string.IsNullOrWhiteSpace(enderecoDrive))
                return endereco;

            // Only scheme, host and port are swapped: with DRIVE_URL on http, localhost and port
            // 8080, a path such as /drive/v3/ is kept under that host.
            var local = new Uri(enderecoDrive);
            return new UriBuilder(endereco) { Scheme = local.Scheme, Host = local.Host, Port = local.Port }.Uri.ToString();
        }

        void ProcurarArquivoId(string caminho)
        {
            var itens = ObterItensNoGoogleDrive(System.IO.Path.GetFileName(caminho));
            // Matches by file name across the whole Drive, not only the folder, and takes the
            // first result; no match leaves idArquivo empty.
            idArquivo = itens?.FirstOrDefault() == null ? string.Empty : itens?.FirstOrDefault().Id;
        }

        public void Dispose()
        {
            // Drops the service reference and resets the upload state to its initial values, so
            // Porcentagem reads 0.
            Servico = null;
            idArquivo = string.Empty;
            tamanhoDoArquivo = 1d;
            progresso = 0d;
        }

        private void VerificarDiretorioPadrao()
        {
            // Matching is by name only, not by folder type. When nothing is found, the folder is
            // created and searched again, and the id of the first result is kept.
            var arquivos = ObterItensNoGoogleDrive(CaminhoDoDiretorioPadrao);
            if(!arquivos.Any())
            {
                CriarDiretorio(CaminhoDoDiretorioPadrao);
                arquivos = ObterItensNoGoogleDrive(CaminhoDoDiretorioPadrao);
            }

            chaveDoDiretorio = arquivos.FirstOrDefault()?.Id;
        }

        void CriarDiretorio(string nomeDiretorio)
        {
            var diretorioMetaData = new Google.Apis.Drive.v3.Data.File();
            diretorioMetaData.Name = nomeDiretorio;
            // This MIME type makes Drive create a folder instead of a file.
            diretorioMetaData.MimeType = "application/vnd.google-apps.folder";

            var request = Servico.Files.Create(diretorioMetaData);
            request.Execute();
        }

        IEnumerable<File> ObterItensNoGoogleDrive(string nomeDoArquivo = "", string chaveDaPastaGmail = "", string id = "")
        {
            var request = Servico.Files.List();

            // Each filter replaces Q instead of combining with it, so when several are given, id
            // wins over folder and folder wins over name; the trashed condition is always
            // appended.
            if(!string.IsNullOrEmpty(nomeDoArquivo))
                request.Q = "name = '" + nomeDoArquivo.Replace("\\", "\\\\").Replace("'", "\\'") + "'";

            if (!string.IsNullOrEmpty(chaveDaPastaGmail))
                request.Q = "'" + chaveDaPastaGmail + "' in parents";

            if(!string.IsNullOrEmpty(id))
                request.Q = "id = '" + id + "'";

            request.Q += " and trashed = false";

            // Fields limits the response to these file properties.
            request.Fields = "files(id, name, description, size,trashed, shared, ownedByMe, isAppAuthorized,createdTime, modifiedTime, parents)";
            var result = request.Execute();
            return result.Files;
        }

        internal void DeletarArquivo(File file)
        {
            var request = Servico.Files.Delete(file.Id);
            request.Execute();
        }

    }
}
