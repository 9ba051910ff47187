/*
 * Downloads a list of files from an Azure file share into a local folder, through a ShareClient
 * built once in the constructor from the account name, share name and SAS token.
 * DescargarArchivosAsync walks the list in order. For each entry it builds a share path under the
 * directory prefix and a checked local path, then awaits DescargarArchivoAsync, so files download
 * one at a time. DescargarArchivoAsync retries transient failures and, on a not-found error, walks
 * back through earlier version directories. DescargarChunksAsync does the ranged reads and reports
 * per-file percentages, which are folded into the overall progress.
 */
using Azure;
using Azure.Storage.Files.Shares;
using Azure.Storage.Files.Shares.Models;
using co.gov.FENDANEX.Standalone.NET.Common.DTO.IntegrityChecker;
using System.Runtime.Versioning;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities
{
    [SupportedOSPlatform("windows")]
    public class AzureFileShareDownloader
    {
        private readonly string _storageAccountName;
        private readonly string _fileShareName;
        private readonly string _directoryPrefix;
        /// <summary>
        /// Optional first directory to try when a file is missing under _directoryPrefix.
        /// ObtenerPrefijoPrevio derives older candidates from it by decrementing its last numeric
        /// segment.
        /// </summary>
        private readonly string? _fallbackDirectoryPrefix;
        private readonly ShareClient _shareClient;
        /// <summary>
        /// Each ranged request asks for at most 4 MiB (4,194,304 bytes); the last chunk of a file
        /// is whatever remains.
        /// </summary>
        private const int CHUNK_SIZE_BYTES = 4 * 1024 * 1024;
        /// <summary>
        /// Retry policy for DescargarArchivoAsync: up to three attempts per file, waiting
        /// RETRY_DELAY_MS times the attempt number between them.
        /// </summary>
        private const int MAX_RETRY_ATTEMPTS = 3;
        private const int RETRY_DELAY_MS = 1000;

        public AzureFileShareDownloader(
            string storageAccountName,
            string sasToken,
            string fileShareName,
            string directoryPrefix,
            string? fallbackDirectoryPrefix = null)
        {
            // Only these three values are required; directoryPrefix and the fallback prefix are
            // stored as given without checks.
            if (string.IsNullOrWhiteSpace(storageAccountName) ||
                string.IsNullOrWhiteSpace(sasToken) ||
                string.IsNullOrWhiteSpace(fileShareName))
            {
                throw new ArgumentException("Las credenciales de conexión a Azure File Share están incompletas.");
            }

            _storageAccountName = storageAccountName;
            _fileShareName = fileShareName;
            _directoryPrefix = directoryPrefix;
            _fallbackDirectoryPrefix = fallbackDirectoryPrefix;

            // A token pasted with its leading '?' is accepted, e.g. "?abc" becomes "abc", so the
            // query string below never starts with "??".
            string cleanSasToken = sasToken.StartsWith('?') ? sasToken[1..] : sasToken;
            // The SAS token travels as the query string of the share URI, so the ShareClient needs
            // no separate credential object.
            Uri shareUri = new($"https://{_storageAccountName}.file.core.windows.net/{_fileShareName}?{cleanSasToken}");

            _shareClient = new ShareClient(shareUri);
        }

        /// <summary>
        /// Valida que las credenciales y la conexión al Azure File Share sean correctas
        /// </summary>
        /// <returns>True si la conexión es exitosa</returns>
        public async Task<bool> ValidarConexionAsync()
        {
            try
            {
                // A share-level properties request is the probe: it fails with 404 when the share
                // does not exist and with 403 when the token lacks access. Both catches below log
                // and return false instead of throwing.
                await _shareClient.GetPropertiesAsync();
                LogControl.RegisterLogFile($"(Actualizador) => Conexión exitosa a Azure File Share: {_fileShareName}",
                    LogControl.LogTypeMessages.Info);
                return true;
            }
            catch (RequestFailedException ex)
            {
                string mensaje = $"Error al conectar a Azure File Share: {ex.Message}";

                if (ex.Status == 404)
                {
                    mensaje += " - El File Share no existe";
                }
                else if (ex.Status == 403)
                {
                    mensaje += " - Acceso denegado, verifique las credenciales";
                }

                LogControl.RegisterLogFile($"(Actualizador) => {mensaje}", LogControl.LogTypeMessages.Error);
                return false;
            }
            catch (Exception ex)
            {
                LogControl.RegisterLogFile($"(Actualizador) => Error inesperado al validar conexión: {ex.Message}",
                    LogControl.LogTypeMessages.Error);
                return false;
            }
        }

        /// <summary>
        /// Descarga múltiples archivos desde Azure File Share
        /// </summary>
        /// <param name="archivos">Lista de archivos a descargar</param>
        /// <param name="localTempFolder">Carpeta temporal local de destino</param>
        /// <param name="overallProgress">Progreso general de descarga</param>
        /// <returns>Task completado cuando todos los archivos se descargaron</returns>
        public async Task DescargarArchivosAsync(
            IEnumerable<ArchivoResponse> archivos,
            string localTempFolder,
            IProgress<DownloadProgress>? overallProgress = null)
        {
            // Copied once so the input is enumerated a single time and its count is known for the
            // progress and log messages.
            List<ArchivoResponse> listaArchivos = [.. archivos];
            int totalArchivos = listaArchivos.Count;
            int archivosDescargados = 0;
            // Used only in the start log message, where an empty prefix is shown as the share
            // root.
            string directorioLog = string.IsNullOrEmpty(_directoryPrefix) ? "raíz" : _directoryPrefix;

            LogControl.RegisterLogFile(
                $"(Actualizador) => Iniciando descarga de {totalArchivos} archivo(s) desde Azure File Share (directorio: {directorioLog})",
                LogControl.LogTypeMessages.Info);

            foreach (ArchivoResponse archivo in listaArchivos)
            {
                archivosDescargados++;
                // El API puede retornar paths con backslashes.
                // Se normaliza y se antepone el prefijo de directorio.
                string fileName = archivo.nombre.Replace("\\", "/");
                string azureFilePath = _directoryPrefix + "/" + fileName;

                // The local path uses the original nombre. ObtenerRutaLocal throws before any
                // download if that path would land outside localTempFolder.
                string localFilePath = ObtenerRutaLocal(localTempFolder, archivo.nombre);

                // FilesCompleted is archivosDescargados - 1 because the counter already includes
                // the file in progress; e.g. while the second of three files downloads, it reports
                // 1 of 3. Progress<double> runs this callback asynchronously, through the
                // synchronization context captured at creation if there is one.
                IProgress<double> fileProgress = new Progress<double>(percent =>
                {
                    overallProgress?.Report(new DownloadProgress
                    {
                        CurrentFileName = archivo.nombre,
                        CurrentFileProgress = percent,
                        FilesCompleted = archivosDescargados - 1,
                        TotalFiles = totalArchivos
                    });
                });
                // Awaited one file at a time. An exception here ends the loop, so later files are
                // not downloaded and the completion message is not logged.
                await DescargarArchivoAsync(azureFilePath, localFilePath, fileProgress);

                // After each file, a report with FilesCompleted equal to the counter and
                // CurrentFileProgress reset to 0 marks that file as done.
                overallProgress?.Report(new DownloadProgress
                {
                    CurrentFileName = archivo.nombre,
                    CurrentFileProgress = 0,
                    FilesCompleted = archivosDescargados,
                    TotalFiles = totalArchivos
                });

                LogControl.RegisterLogFile(
                    $"(Actualizador) => Descargado ({archivosDescargados}/{totalArchivos}): {archivo.nombre}",
                    LogControl.LogTypeMessages.Info);
            }

            LogControl.RegisterLogFile(
                $"(Actualizador) => Descarga completa: {totalArchivos} archivo(s) descargado(s) exitosamente",
                LogControl.LogTypeMessages.Info);
        }

        /// <summary>
        /// Combina la carpeta local de destino con la ruta relativa del archivo,
        /// verificando que el resultado permanezca dentro de dicha carpeta.
        /// </summary>
        private static string ObtenerRutaLocal(string localFolder, string relativePath)
        {
            // combined is the value returned; the full-path forms below serve only the containment
            // check.
            string combined = Path.Combine(localFolder, relativePath);
            // An empty localFolder is checked against the current directory, since
            // Path.GetFullPath rejects an empty string.
            string fullBase = Path.GetFullPath(string.IsNullOrEmpty(localFolder) ? "." : localFolder);
            string fullPath = Path.GetFullPath(string.IsNullOrEmpty(localFolder) ? Path.Combine(fullBase, relativePath) : combined);
            // The trailing separator keeps a sibling such as C:\tmp2 from passing as being inside
            // C:\tmp.
            string basePrefix = Path.EndsInDirectorySeparator(fullBase) ? fullBase : fullBase + Path.DirectorySeparatorChar;

            // The comparison ignores case, as Windows paths do. Under C:\tmp, "..\x.dll" resolves
            // to C:\x.dll and throws. A rooted relativePath throws too, because Path.Combine then
            // ignores localFolder.
            if (!fullPath.StartsWith(basePrefix, StringComparison.OrdinalIgnoreCase))
            {
                throw new InvalidOperationException(
                    $"La ruta del archivo '{relativePath}' queda fuera de la carpeta de destino.");
            }

            // The path is returned unnormalized, so it stays relative to the current directory
            // when localFolder is relative.
            return combined;
        }

        /// <summary>
        /// Descarga un archivo individual con reintentos
        /// </summary>
        private async Task DescargarArchivoAsync(string azureFilePath, string localDestinationPath,
            IProgress<double>? progress = null)
        {
            int intentos = 0;
            Exception? lastException = null;

            while (intentos < MAX_RETRY_ATTEMPTS)
            {
                try
                {
                    // Counted at the top of each try, so the primary path is downloaded at most
                    // MAX_RETRY_ATTEMPTS times.
                    intentos++;

                    // Obtener referencia al archivo en Azure (ruta completa con separadores de directorio)
                    ShareFileClient fileClient = GetFileClientForPath(azureFilePath);

                    // Descargar en chunks con progreso
                    await DescargarChunksAsync(fileClient, localDestinationPath, progress);

                    return; // Éxito
                }
                catch (RequestFailedException ex) when (ex.Status == 404)
                {
                    // El archivo no existe en la versión destino.
                    // Se busca en versiones previas hacia atrás hasta encontrarlo.
                    string? fallbackPrefix = _fallbackDirectoryPrefix;
                    string relativeFilePath = azureFilePath[_directoryPrefix.Length..].TrimStart('/');

                    while (!string.IsNullOrEmpty(fallbackPrefix))
                    {
                        string fallbackFilePath = fallbackPrefix + "/" + relativeFilePath;
                        LogControl.RegisterLogFile(
                            $"(Actualizador) => '{relativeFilePath}' no encontrado en versión nueva, buscando en: {fallbackPrefix}",
                            LogControl.LogTypeMessages.Warning);
                        try
                        {
                            ShareFileClient fallbackClient = GetFileClientForPath(fallbackFilePath);
                            await DescargarChunksAsync(fallbackClient, localDestinationPath, progress);
                            LogControl.RegisterLogFile(
                                $"(Actualizador) => Descargado desde versión anterior: {fallbackFilePath}",
                                LogControl.LogTypeMessages.Info);
                            return;
                        }
                        catch (RequestFailedException ex2) when (ex2.Status == 404)
                        {
                            // Only a 404 moves on to the next older version. Any other error from
                            // a fallback download leaves this catch clause and propagates out of
                            // the method without further retries.
                            fallbackPrefix = ObtenerPrefijoPrevio(fallbackPrefix);
                        }
                    }

                    string msg = $"Archivo '{relativeFilePath}' no encontrado en ninguna versión disponible en Azure File Share.";
                    LogControl.RegisterLogFile($"(Actualizador) => {msg}", LogControl.LogTypeMessages.Error);
                    // Thrown inside this catch clause, so the sibling catch below does not see it:
                    // a missing file ends the method at once instead of being retried.
                    throw new FileNotFoundException(msg, relativeFilePath, ex);
                }
                catch (Exception ex)
                {
                    // Any other failure, including errors creating or writing the local file, is
                    // kept as the inner exception for the final throw.
                    lastException = ex;

                    if (intentos < MAX_RETRY_ATTEMPTS)
                    {
                        LogControl.RegisterLogFile(
                            $"(Actualizador) => Error al descargar {azureFilePath} intento {intentos}/{MAX_RETRY_ATTEMPTS}: {ex.Message}. Reintentando...",
                            LogControl.LogTypeMessages.Warning);
                        // Waits 1000 ms after the first failed attempt and 2000 ms after the
                        // second. After the third, the loop ends without waiting.
                        await Task.Delay(RETRY_DELAY_MS * intentos); // Espera incremental
                    }
                    else
                    {
                        LogControl.RegisterLogFile(
                            $"(Actualizador) => Error al descargar {azureFilePath} después de {MAX_RETRY_ATTEMPTS} intentos: {ex.Message}",
                            LogControl.LogTypeMessages.Error);
                    }
                }
            }

            // Reached only when every attempt failed with a non-404 error.
            throw new InvalidOperationException(
                $"No se pudo descargar el archivo {azureFilePath} después de {MAX_RETRY_ATTEMPTS} intentos",
                lastException);
        }

        /// <summary>
        /// Descarga un archivo por chunks desde el objeto ShareFileClient dado.
        /// </summary>
        private async Task DescargarChunksAsync(ShareFileClient fileClient, string localDestinationPath,
            IProgress<double>? progress)
        {
            // Obtener información del archivo y tamaño para calcular chunks
            Response<ShareFileProperties> properties = await fileClient.GetPropertiesAsync();
            // The reported size bounds the ranged reads. A zero-length file skips the loop,
            // leaving an empty local file and no progress report.
            long fileSize = properties.Value.ContentLength;

            // Crear directorio local si no existe
            string? directory = Path.GetDirectoryName(localDestinationPath);
            // Missing parent folders are created so nested names such as Bin/a.dll can be written.
            if (!string.IsNullOrEmpty(directory) && !Directory.Exists(directory))
            {
                Directory.CreateDirectory(directory);
            }

            using FileStream fileStream = new(localDestinationPath, FileMode.Create, FileAccess.Write, FileShare.None);
            // The stream above uses FileMode.Create, which truncates any existing file, so each
            // retry or fallback attempt rewrites the file from the start.
            long offset = 0;
            long bytesDownloaded = 0;

            while (offset < fileSize)
            {
                // E.g. a 10 MiB file is read as 4, 4 and 2 MiB ranges, reporting 40, 80 and 100
                // percent.
                long chunkSize = Math.Min(CHUNK_SIZE_BYTES, fileSize - offset);

                ShareFileDownloadOptions downloadOptions = new()
                {
                    Range = new HttpRange(offset, chunkSize)
                };

                // Each range is a separate request. Its content is copied straight into the file
                // and disposed before the next request.
                Response<ShareFileDownloadInfo> response = await fileClient.DownloadAsync(downloadOptions);
                using (ShareFileDownloadInfo chunk = response.Value)
                {
                    await chunk.Content.CopyToAsync(fileStream);
                }

                offset += chunkSize;
                bytesDownloaded += chunkSize;

                double percentComplete = (double)bytesDownloaded / fileSize * 100;
                progress?.Report(percentComplete);
            }
        }

        /// <summary>
        /// Dado un prefijo de directorio con número (ej: ENTERPRISE_RELEASE/v2.0.0.4),
        /// retorna el prefijo de la versión anterior decrementando el último segmento
        /// (ej: ENTERPRISE_RELEASE/v2.0.0.3). Retorna null si no es posible.
        /// </summary>
        private static string? ObtenerPrefijoPrevio(string directoryPrefix)
        {
            // Only the last '/'-separated segment is changed; a prefix without '/' has no earlier
            // version and yields null.
            int lastSlash = directoryPrefix.LastIndexOf('/');
            if (lastSlash < 0) return null;

            string baseDir = directoryPrefix[..lastSlash];
            string[] parts = directoryPrefix[(lastSlash + 1)..].Split('.');

            if (!int.TryParse(parts[^1], out int lastNum) || lastNum <= 0) return null;

            // Only the last piece changes, e.g. "REL/1.2.10" becomes "REL/1.2.9".
            parts[^1] = (lastNum - 1).ToString();
            return baseDir + "/" + string.Join('.', parts);
        }

        /// <summary>
        /// Construye un objeto ShareFileClient navegando el path completo de Azure File
        /// usando separadores de directorio dinámicos.
        /// ejemplo: "RELEASE/v2.0.0.2/PreRequisitos/dotnet-hosting.exe"
        ///   => GetRootDirectoryClient().GetSubdirectoryClient("RELEASE")
        ///      .GetSubdirectoryClient("v2.0.0.2")
        ///      .GetSubdirectoryClient("PreRequisitos")
        ///      .GetFileClient("dotnet-hosting.exe")
        /// </summary>
        private ShareFileClient GetFileClientForPath(string azureFilePath)
        {
            // The last segment is the file name, and each earlier segment becomes one nested
            // directory client. Building these clients sends no request, so a missing directory
            // surfaces later as a 404 from the first call on the file client.
            string[] parts = azureFilePath.Split('/');
            string fileName = parts[^1];

            ShareDirectoryClient currentDir = _shareClient.GetRootDirectoryClient();
            for (int i = 0; i < parts.Length - 1; i++)
            {
                currentDir = currentDir.GetSubdirectoryClient(parts[i]);
            }

            return currentDir.GetFileClient(fileName);
        }
    }
}
