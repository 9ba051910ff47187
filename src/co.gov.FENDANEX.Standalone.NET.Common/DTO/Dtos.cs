/*
 * Plain data shapes with no logic: the bridge's local settings, the settings the web API sends
 * back, version file lists with their hashes, download progress, coordinates and the records of
 * web API calls. Each string property starts as an empty string and each list as a new empty list,
 * so an object built with the parameterless constructor holds "" or an empty list where no value
 * was set, never null. Numbers, flags and enums start at their zero value. TransactionLogDto and
 * TransactionDetailDto are the inputs that TransactionService hands to the repositories in
 * BridgeContext.cs.
 */
namespace co.gov.FENDANEX.Standalone.NET.Common.DTO
{
    /// <summary>The bridge's integrity, update, geolocation and sync settings (kept encrypted in the registry).</summary>
    public class IntegrityCheckerConfiguration
    {
        public string LogPath { get; set; } = string.Empty;
        public string CurrentVersion { get; set; } = string.Empty;
        public string GemBoxLic { get; set; } = string.Empty;
        public string SelectedVersionEndpoint { get; set; } = string.Empty;
        public string LatestVersionEndpoint { get; set; } = string.Empty;
        public string AzureStorageAccountName { get; set; } = string.Empty;
        public string AzureStorageKey { get; set; } = string.Empty;
        public string AzureFileShareName { get; set; } = string.Empty;
        public string AzureDirectoryPrefix { get; set; } = string.Empty;
        public string ConfigSyncEndpoint { get; set; } = string.Empty;
        /// <summary>
        /// The four intervals are milliseconds with no initializer, so each is 0 until it is set;
        /// nothing here enforces a minimum.
        /// </summary>
        public int ConfigSyncTaskMillisecondsInterval { get; set; }
        public int UpdaterTaskMillisecondsInterval { get; set; }
        public int GeolocationTaskMillisecondsInterval { get; set; }
        public int IntegrityTaskMillisecondsInterval { get; set; }
        public int DataRetentionDays { get; set; }
        public int IdAutoridad { get; set; }
        public bool UpdaterFlag { get; set; }
        public bool IntegrityFlag { get; set; }
        public bool GeoRefFlag { get; set; }
        public bool HasIntegrity { get; set; }
        public bool HasFirsIntegrityCheck { get; set; }
        /// <summary>
        /// Null means no expiration date has been set.
        /// </summary>
        public DateTime? ExpirationDate { get; set; }
    }

    public class NetworkAdapterInfo
    {
        public string Name { get; set; } = string.Empty;
        public string Mac { get; set; } = string.Empty;
        public string Ip { get; set; } = string.Empty;
    }
}

namespace co.gov.FENDANEX.Standalone.NET.Common.DTO.IntegrityChecker
{
    /// <summary>The settings the web API sends to the bridge (decrypted).</summary>
    public class RemoteConfigurationResponse
    {
        /// <summary>
        /// This has most of the same settings names as IntegrityCheckerConfiguration. It lacks
        /// LogPath, CurrentVersion, ConfigSyncEndpoint, IdAutoridad, HasIntegrity,
        /// HasFirsIntegrityCheck and ExpirationDate, and it adds EstadoMigracion.
        /// </summary>
        public bool UpdaterFlag { get; set; }
        public bool IntegrityFlag { get; set; }
        public bool GeoRefFlag { get; set; }
        public string SelectedVersionEndpoint { get; set; } = string.Empty;
        public string LatestVersionEndpoint { get; set; } = string.Empty;
        public string AzureStorageAccountName { get; set; } = string.Empty;
        public string AzureStorageKey { get; set; } = string.Empty;
        public string AzureFileShareName { get; set; } = string.Empty;
        public string AzureDirectoryPrefix { get; set; } = string.Empty;
        public int UpdaterTaskMillisecondsInterval { get; set; }
        public int GeolocationTaskMillisecondsInterval { get; set; }
        public int IntegrityTaskMillisecondsInterval { get; set; }
        public int ConfigSyncTaskMillisecondsInterval { get; set; }
        public int DataRetentionDays { get; set; }
        public string GemBoxLic { get; set; } = string.Empty;
        public string EstadoMigracion { get; set; } = string.Empty;
    }

    /// <summary>The web API's answer to a settings sync: the encrypted settings.</summary>
    public class ConfigSyncApiResponse
    {
        /// <summary>
        /// Holds the still encrypted settings text; it stays "" when none was set.
        /// </summary>
        public string Data { get; set; } = string.Empty;
    }

    public class VersionSolicitadaRequest
    {
        public int idProveedor { get; set; }
        public string version { get; set; } = string.Empty;
    }

    /// <summary>The files of a version with their hashes, its validity and migration state.</summary>
    public class VersionSolicitadaResponse
    {
        public List<ArchivoResponse> archivos { get; set; } = new List<ArchivoResponse>();
        /// <summary>
        /// Null when no validity date is given; unlike the strings, it has no default value.
        /// </summary>
        public DateTime? vigencia { get; set; }
        public string estadoMigracion { get; set; } = string.Empty;
    }

    public class UltimaVersionResponse
    {
        public string version { get; set; } = string.Empty;
        public List<ArchivoResponse> archivos { get; set; } = new List<ArchivoResponse>();
        public string estadoMigracion { get; set; } = string.Empty;
    }

    public class ArchivoResponse
    {
        public int id { get; set; }
        public string nombre { get; set; } = string.Empty;
        public string hash { get; set; } = string.Empty;
        /// <summary>
        /// hash and hashLocal are separate strings, both "" until set; nothing in this type
        /// compares them.
        /// </summary>
        public string hashLocal { get; set; } = string.Empty;
    }

    public class DownloadProgress
    {
        public string CurrentFileName { get; set; } = string.Empty;
        /// <summary>
        /// A plain double with no range check, so any value, negative or above any limit, is kept
        /// as given.
        /// </summary>
        public double CurrentFileProgress { get; set; }
        public int FilesCompleted { get; set; }
        public int TotalFiles { get; set; }
    }
}

namespace co.gov.FENDANEX.Standalone.NET.Common.DTO.Geolocalizacion
{
    /// <summary>
    /// It has the same two coordinates as Coordenadas, and both start at 0.0 until set.
    /// </summary>
    public class GeocodificacionResponseGetEntity
    {
        public double latitud { get; set; }
        public double longitud { get; set; }
    }

    public class Coordenadas
    {
        public double latitud { get; set; }
        public double longitud { get; set; }
    }
}

namespace co.gov.FENDANEX.Standalone.NET.Common.DTO.Monitor.Entity
{
    /// <summary>One call to the web API: when and how it went, with its detail.</summary>
    public class TransactionLogDto
    {
        public DateTime Date { get; set; }
        public DateTime StartTime { get; set; }
        public DateTime? FinishTime { get; set; }
        /// <summary>
        /// The enum starts at 1, so an unset Status is 0, which matches no named member.
        /// TransactionLogRepository stores (int)Status, so such a record is written as 0.
        /// </summary>
        public Repository.TransactionStatuses Status { get; set; }
        public int OperationId { get; set; }
        /// <summary>
        /// Detail is never null unless set to null. TransactionService therefore writes a detail
        /// row even for a record whose detail was never filled, with an empty RequestURL and NULLs.
        /// </summary>
        public TransactionDetailDto Detail { get; set; } = new TransactionDetailDto();
    }

    public class TransactionDetailDto
    {
        public string RequestURL { get; set; } = string.Empty;
        /// <summary>
        /// These nullable fields become SQL NULL when null, through the DBNull mapping in
        /// TransactionDetailRepository.
        /// </summary>
        public string? RequestHeader { get; set; }
        public string? RequestBody { get; set; }
        public int? ResponseCode { get; set; }
        public string? ResponseBody { get; set; }
    }
}

namespace co.gov.FENDANEX.Standalone.NET.Common.DTO.Monitor.Repository
{
    /// <summary>
    /// The explicit numbers are what goes into the Status column, for example ERROR is stored as 3,
    /// so renumbering changes the meaning of rows already stored.
    /// </summary>
    public enum TransactionStatuses { STARTED = 1, CORRECT = 2, ERROR = 3, INTERRUPTED = 4 }
}

namespace co.gov.FENDANEX.Standalone.NET.Common.DTO.Impresiones
{
    /// <summary>A print queue entry, as the bridge's massive print component gives it.</summary>
    public class ColaEntity { }
}

namespace co.gov.FENDANEX.Standalone.NET.Common.DTO.Impresiones.WPF
{
    /// <summary>A print preview asked of the bridge's preview window, and its answer.</summary>
    public class PreviewRequestEntity { }
    /// <summary>
    /// Holds no members, like the other entity classes around it.
    /// </summary>
    public class PreviewResponseEntity { }
}

namespace co.gov.FENDANEX.Standalone.NET.Common.DTO.Impresion
{
    public class VenalResponseEntity { }
    public class ImpresoraEntityIn { }
    public class ImpresoraEntity { }
}
