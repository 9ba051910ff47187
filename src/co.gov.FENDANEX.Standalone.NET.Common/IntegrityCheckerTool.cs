/*
 * Keeps an installed program in step with a file inventory published by a server, and stores its
 * settings encrypted in the Windows registry. The configuration, the local inventory and the tech
 * mode value are each serialized with Newtonsoft.Json where needed and encrypted with a key string
 * built the same way from the SysRef registry value. ValidarIntegridad hashes installed files
 * against the inventory and records each file's local hash in the shared static _versionActual,
 * then saves it. DescargarUltimaVersion later reads those hashes to pick changed files, stops the
 * Bridge processes, downloads from an Azure file share into a per-process temp folder, copies over
 * the install tree, saves the new inventory and restarts the processes.
 * SincronizarConfiguracionRemota pulls an encrypted configuration from the server, validates it
 * and merges it into the stored one.
 */
using co.gov.FENDANEX.Standalone.NET.Common.DTO;
using co.gov.FENDANEX.Standalone.NET.Common.DTO.Geolocalizacion;
using co.gov.FENDANEX.Standalone.NET.Common.DTO.IntegrityChecker;
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools;
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos;
using Newtonsoft.Json;
using System.Diagnostics;
using System.Globalization;
using System.Runtime.Versioning;
using System.Text;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities
{
    /// <summary>
    /// All state is static and shared by every caller in the process, with no locking;
    /// _versionActual is replaced at the start of both ValidarIntegridad and
    /// DescargarUltimaVersion.
    /// </summary>
    public static class IntegrityCheckerTool
    {
        /// <summary>
        /// One cipher instance serves every registry read and write in this class, plus the
        /// decryption of the remote configuration.
        /// </summary>
        private static CifradoAes _aes = new CifradoAes();
        private static SecureUtlis _secureUtils = new SecureUtlis();
        /// <summary>
        /// Fetches the inventory of one specific version, identified by provider id and version
        /// text.
        /// </summary>
        private static Proxy<VersionSolicitadaResponse, VersionSolicitadaRequest> _proxyVersionSolicitada = new Proxy<VersionSolicitadaResponse, VersionSolicitadaRequest>();
        /// <summary>
        /// Fetches the latest published version together with its file inventory.
        /// </summary>
        private static Proxy<UltimaVersionResponse> _proxyUltimaVersion = new Proxy<UltimaVersionResponse>();
        private static Proxy<GeocodificacionResponseGetEntity> _proxyGetCoordenadasAT = new Proxy<GeocodificacionResponseGetEntity>();
        /// <summary>
        /// Parsed once during static initialization; if the certificate value is not an integer,
        /// int.Parse throws and the first use of the class fails with a
        /// TypeInitializationException.
        /// </summary>
        [SupportedOSPlatform("windows")]
        private static int _idProveedor = int.Parse(CertificadoUtils.obtnerIdProveedor());
        /// <summary>
        /// Inventory shared by ValidarIntegridad, ValidarIntegridadInstalacion and
        /// DescargarUltimaVersion; ValidarIntegridadInstalacion writes hashLocal into its entries
        /// by id.
        /// </summary>
        private static VersionSolicitadaResponse _versionActual;
        /// <summary>
        /// A random folder name fixed for the life of the process, so DescargarArchivos and
        /// ReemplazarArchivos resolve the same temp folder.
        /// </summary>
        private static string _tempDownloadFolder = Guid.NewGuid().ToString();
        /// <summary>
        /// Must stay declared after _idProveedor, because static field initializers run in textual
        /// order. Together with the id it forms the "{id} {proveedor}" folder name that marks
        /// provider-specific files.
        /// </summary>
        [SupportedOSPlatform("windows")]
        private static RegistryTools.BiometricProviders _proveedor = (RegistryTools.BiometricProviders)_idProveedor;

        // Flag volátil para controlar el estado de actualización en progreso
        private static volatile bool _actualizacionEnProgreso = false;

        /// <summary>
        /// Proceso principal del Bridge.
        /// </summary>
        public const string NombreProcesoStandalone = "co.gov.FENDANEX.Standalone.NET.SetUp.BridgeFendanex2";

        /// <summary>
        /// Proceso TaskBar NetFramework.
        /// </summary>
        public const string NombreProcesoTaskBarNF = "co.gov.FENDANEX.Standalone.NETFramework.Common.TaskBar";

        /// <summary>
        /// Indica si hay una actualización de archivos en progreso.
        /// </summary>
        public static bool ActualizacionEnProgreso => _actualizacionEnProgreso;

        /// <summary>
        /// Loads the Bridge main DLL from bridgeDirectory and reads the file version from the
        /// loaded assembly's file on disk; returns an empty string when that file carries no file
        /// version.
        /// </summary>
        public static string GetAssemblyFileVersion(string bridgeDirectory)
        {
            var filepath = ProcesosSO.LoadAssembly($"{bridgeDirectory}\\{NombreProcesoStandalone}.dll").Location;
            var version = FileVersionInfo.GetVersionInfo(filepath).FileVersion;

            return version == null ? string.Empty : version.ToString();
        }

        [SupportedOSPlatform("windows")]
        public static string GetBaseUrl()
        {
            var endpoint = RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.BaseEndPoint);

            if (string.IsNullOrEmpty(endpoint))
            {
                return string.Empty;
            }

            try
            {
                var uri = new Uri(endpoint);
                return uri.Scheme + "://" + uri.Host;
            }
            catch
            {
                // Reached when the value is not an absolute URI; it cuts at the last '/' only when
                // that slash lies beyond index 8. "myserver/api/v1" has its last slash at 12 and
                // yields "myserver/api", while "host/api/v1" has it at 8 and is returned whole.
                int fourthSlash = endpoint.LastIndexOf('/');
                if (fourthSlash > 8)
                {
                    return endpoint.Substring(0, fourthSlash);
                }
                return endpoint;
            }
        }

        /// <summary>
        /// Never returns null: when deserialization yields null, a default object with empty
        /// strings and a 300000 ms (five minute) sync interval is returned. Callers change the
        /// result and write it back through SetConfiguration.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public static IntegrityCheckerConfiguration GetConfiguration()
        {
            // Json.NET uses this culture for culture-dependent conversions while reading the
            // stored JSON.
            var jsonSerializerSettings = new JsonSerializerSettings { Culture = CultureInfo.CurrentCulture };
            // The key string is the SysRef value passed through DesEncriptarSimple, UTF-8 encoded
            // and Base64 encoded, then handed to descifrar along with 1. Every cipher call in this
            // class repeats this recipe, so a change in one place makes values written by the
            // others unreadable.
            var configuration = JsonConvert.DeserializeObject<IntegrityCheckerConfiguration>(_aes.descifrar(RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.ModCfg), Convert.ToBase64String(Encoding.UTF8.GetBytes(Seguridad.DesEncriptarSimple(RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.SysRef)))), 1), jsonSerializerSettings);

            if (configuration == null)
            {
                // Fields not set here keep their type defaults.
                return new IntegrityCheckerConfiguration()
                {
                    LogPath = string.Empty,
                    CurrentVersion = string.Empty,
                    GemBoxLic = string.Empty,
                    SelectedVersionEndpoint = string.Empty,
                    LatestVersionEndpoint = string.Empty,
                    AzureStorageAccountName = string.Empty,
                    AzureStorageKey = string.Empty,
                    AzureFileShareName = string.Empty,
                    AzureDirectoryPrefix = string.Empty,
                    ConfigSyncEndpoint = string.Empty,
                    ConfigSyncTaskMillisecondsInterval = 300000
                };
            }

            return configuration;
        }

        /// <summary>
        /// Serializes the whole object and overwrites ModCfg, so any field the caller did not load
        /// first is lost.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public static void SetConfiguration(IntegrityCheckerConfiguration configuration)
        {
            string value = _aes.cifrar(JsonConvert.SerializeObject(configuration), Convert.ToBase64String(Encoding.UTF8.GetBytes(Seguridad.DesEncriptarSimple(RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.SysRef)))), 1);

            RegistryTools.SetCompanyValue(RegistryTools.CompanyValue.ModCfg, value);
        }

        /// <summary>
        /// Returns null when nothing is stored; both ValidarIntegridad and DescargarUltimaVersion
        /// then fall back to the server's inventory for the configured CurrentVersion.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public static VersionSolicitadaResponse? GetLocalInventory()
        {
            var inventory = RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.LocalInventory);
            if (!string.IsNullOrEmpty(inventory))
            {
                return JsonConvert.DeserializeObject<VersionSolicitadaResponse>(_aes.descifrar(inventory, Convert.ToBase64String(Encoding.UTF8.GetBytes(Seguridad.DesEncriptarSimple(RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.SysRef)))), 1));
            }

            return null;
        }

        /// <summary>
        /// The stored inventory includes the hashLocal values filled in during validation, which
        /// the updater later compares against.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public static void SetLocalInventory(VersionSolicitadaResponse configuration)
        {
            RegistryTools.SetCompanyValue(RegistryTools.CompanyValue.LocalInventory, _aes.cifrar(JsonConvert.SerializeObject(configuration), Convert.ToBase64String(Encoding.UTF8.GetBytes(Seguridad.DesEncriptarSimple(RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.SysRef)))), 1));
        }

        /// <summary>
        /// Stores the migration state as encrypted text; SincronizarConfiguracionRemota only passes
        /// four-character strings of '0' and '1', while ValidarIntegridad stores whatever the
        /// inventory holds.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public static void SetTechMode(string techModeValue)
        {
            RegistryTools.SetCompanyValue(RegistryTools.CompanyValue.TechMode, _aes.cifrar(techModeValue, Convert.ToBase64String(Encoding.UTF8.GetBytes(Seguridad.DesEncriptarSimple(RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.SysRef)))), 1));
        }

        /// <summary>
        /// Returns an empty string when no value is stored, so ValidarIntegridad sees a difference
        /// on the first run whenever the inventory's estadoMigracion is non-empty.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public static string GetTechMode()
        {
            string techModeEncrypted = RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.TechMode);

            if (!string.IsNullOrEmpty(techModeEncrypted))
            {
                return _aes.descifrar(techModeEncrypted, Convert.ToBase64String(Encoding.UTF8.GetBytes(Seguridad.DesEncriptarSimple(RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.SysRef)))), 1);
            }

            return string.Empty;
        }

        /// <summary>
        /// The configuration is passed by ref and updated in place, so the caller sees the new
        /// HasIntegrity, ExpirationDate and HasFirsIntegrityCheck values. It returns the inventory
        /// used together with the combined result of all four checks.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public static (VersionSolicitadaResponse VersionActual, bool HasIntegrity) ValidarIntegridad(ref IntegrityCheckerConfiguration configuration)
        {
            // The inventory is reloaded on every call, replacing whatever a previous call left in
            // the shared field.
            _versionActual = GetLocalInventory();

            // Si no hay inventario local, obtenerlo del servidor remoto
            if (_versionActual == null)
            {
                LogControl.RegisterLogFile("(Integridad de archivos) => Inventario local no disponible, consultando inventario remoto...", LogControl.LogTypeMessages.Warning);

                // The endpoint is a format string whose {0} is filled with BaseEndPoint; the
                // request carries the provider id and the configured current version.
                _versionActual = _proxyVersionSolicitada.GetByParam(string.Format(configuration.SelectedVersionEndpoint, RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.BaseEndPoint)), new VersionSolicitadaRequest() { idProveedor = _idProveedor, version = configuration.CurrentVersion }, "");

                LogControl.RegisterLogFile($"(Integridad de archivos) => Inventario remoto obtenido exitosamente. Archivos: {_versionActual.archivos.Count()}", LogControl.LogTypeMessages.Info);
            }

            // Shared .NET 8 files: entries under "NET8\" outside the provider folder, with "NET8\"
            // stripped so "NET8\lib\a.dll" is checked as ".\lib\a.dll". Entries containing neither
            // "NET8\" nor "NF\" go through none of the four checks.
            var fileIntegrityCheck1 = ValidarIntegridadInstalacion(_versionActual.archivos
                .Where(r => r.nombre.Contains("NET8\\") && !r.nombre.Contains($"NET8\\{_idProveedor} {_proveedor}\\"))
                .Select(r => new ArchivoResponse()
                {
                    hash = r.hash,
                    id = r.id,
                    nombre = r.nombre.Replace("NET8\\", string.Empty).Replace($"{_idProveedor} {_proveedor}\\", string.Empty)
                }), ".");

            // Provider .NET 8 files: both prefixes are stripped, so "NET8\{id} {proveedor}\b.dll"
            // is checked as ".\b.dll", flattened next to the shared files.
            var fileIntegrityCheck2 = ValidarIntegridadInstalacion(_versionActual.archivos
                .Where(r => r.nombre.Contains($"NET8\\{_idProveedor} {_proveedor}\\"))
                .Select(r => new ArchivoResponse()
                {
                    hash = r.hash,
                    id = r.id,
                    nombre = r.nombre.Replace("NET8\\", string.Empty).Replace($"{_idProveedor} {_proveedor}\\", string.Empty)
                }), ".");

            // Shared .NET Framework files: "NF\" becomes "NetFramework\", so "NF\c.dll" is checked
            // as ".\NetFramework\c.dll".
            var fileIntegrityCheck3 = ValidarIntegridadInstalacion(_versionActual.archivos
                .Where(r => r.nombre.Contains("NF\\") && !r.nombre.Contains($"NF\\{_idProveedor} {_proveedor}\\"))
                .Select(r => new ArchivoResponse()
                {
                    hash = r.hash,
                    id = r.id,
                    nombre = r.nombre.Replace("NF\\", "NetFramework\\").Replace($"\\{_idProveedor} {_proveedor}\\", "\\")
                }), ".");

            // Provider .NET Framework files: "NF\{id} {proveedor}\d.dll" becomes
            // "NetFramework\d.dll", matching where ReemplazarArchivos puts them.
            var fileIntegrityCheck4 = ValidarIntegridadInstalacion(_versionActual.archivos
                .Where(r => r.nombre.Contains($"NF\\{_idProveedor} {_proveedor}\\"))
                .Select(r => new ArchivoResponse()
                {
                    hash = r.hash,
                    id = r.id,
                    nombre = r.nombre.Replace("NF\\", "NetFramework\\").Replace($"\\{_idProveedor} {_proveedor}\\", "\\")
                }), ".");

            // All four checks have already run as separate statements, so every entry got its
            // hashLocal and every failure was logged before the results are combined.
            var fileIntegrityCheck = fileIntegrityCheck1 && fileIntegrityCheck2 && fileIntegrityCheck3 && fileIntegrityCheck4;

            // Actualizar configuración si hay cambios
            if (!configuration.HasIntegrity.Equals(fileIntegrityCheck) || !configuration.ExpirationDate.Equals(_versionActual.vigencia) || !GetTechMode().Equals(_versionActual.estadoMigracion) || !configuration.HasFirsIntegrityCheck)
            {
                // Reached only when the result, the expiry or the tech mode differs from what is
                // stored, or no first check has been recorded yet, so the registry is not
                // rewritten on every run.
                configuration.HasIntegrity = fileIntegrityCheck;
                configuration.ExpirationDate = _versionActual.vigencia;
                configuration.HasFirsIntegrityCheck = true;

                SetConfiguration(configuration);
                SetTechMode(_versionActual.estadoMigracion);
            }

            // Always saved, even with no changes, so the hashLocal values just measured persist
            // for DescargarUltimaVersion.
            SetLocalInventory(_versionActual);

            if (fileIntegrityCheck)
            {
                LogControl.RegisterLogFile($"(Integridad de archivos) => Validación exitosa. Versión: {configuration.CurrentVersion}, Archivos evaluados: {_versionActual.archivos.Count()}", LogControl.LogTypeMessages.Info);
            }
            else
            {
                LogControl.RegisterLogFile("(Integridad de archivos) => Validación fallida. Se detectaron archivos corruptos o faltantes", LogControl.LogTypeMessages.Warning);
            }

            return (_versionActual, fileIntegrityCheck);
        }

        /// <summary>
        /// Checks each entry under carpetaDestino and keeps going after a failure, so one run logs
        /// every bad file. A file fails when its name resolves outside the folder, when it is
        /// absent, or when its SHA-1 differs from the expected hash.
        /// </summary>
        [SupportedOSPlatform("windows")]
        private static bool ValidarIntegridadInstalacion(IEnumerable<ArchivoResponse> archivos, string carpetaDestino)
        {
            bool valido = true;

            foreach (var file in archivos)
            {
                var rutaArchivo = $"{carpetaDestino}\\{file.nombre}";
                string absolutePath = Path.GetFullPath(rutaArchivo);
                // Stays empty for absent or out-of-tree files, so their hashLocal becomes "" and
                // DescargarUltimaVersion then compares against the inventory hash instead.
                string hash = string.Empty;

                // Rejects names such as "..\..\x.dll" that resolve outside carpetaDestino, without
                // touching the file.
                if (!EstaDentroDeDirectorio(carpetaDestino, file.nombre))
                {
                    valido = false;
                    LogControl.RegisterLogFile($"(Integridad de archivos) => Ruta de archivo fuera del directorio de instalación: {file.nombre}", LogControl.LogTypeMessages.Error);
                }
                else if (File.Exists(rutaArchivo))
                {
                    hash = _secureUtils.GetFileHashSHA1(rutaArchivo);

                    // string.Equals is ordinal and case-sensitive, so GetFileHashSHA1 must produce
                    // the same letter case as the server's hashes.
                    if (!file.hash.Equals(hash))
                    {
                        valido = false;
                        LogControl.RegisterLogFile($"(Integridad de archivos) => Fallo de integridad en archivo {absolutePath} con hash local {hash} y hash remoto {file.hash}", LogControl.LogTypeMessages.Error);
                    }
                }
                else
                {
                    valido = false;
                    LogControl.RegisterLogFile($"(Integridad de archivos) => Se esperaba el archivo {absolutePath}", LogControl.LogTypeMessages.Error);
                }

                if (_versionActual != null)
                {
                    // Ids come from entries projected out of this same inventory, so First finds a
                    // match; hashLocal records what is actually on disk.
                    _versionActual.archivos.First(r => r.id.Equals(file.id)).hashLocal = hash;
                }
            }

            return valido;
        }

        /// <summary>
        /// The endpoint format receives BaseEndPoint as {0} and the provider id as {1}; the token
        /// argument is empty.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public static UltimaVersionResponse? ConsultarUltimaVersion(IntegrityCheckerConfiguration configuration)
        {
            return _proxyUltimaVersion.Get(string.Format(configuration.LatestVersionEndpoint, RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.BaseEndPoint), _idProveedor), "");
        }

        /// <summary>
        /// Stops processes by name so their files can be overwritten; it runs before any file is
        /// downloaded or replaced.
        /// </summary>
        [SupportedOSPlatform("windows")]
        private static void InterrumpirProcesosBridge()
        {
            ProcesosSO.InterrumpirProcesosWindows(NombreProcesoStandalone);
            ProcesosSO.InterrumpirProcesosWindows("co.gov.FENDANEX.Standalone.NET.Biometricos.WPF");
            ProcesosSO.InterrumpirProcesosWindows("co.gov.FENDANEX.Standalone.NET.FirmaDigital.WPF");
            ProcesosSO.InterrumpirProcesosWindows("co.gov.FENDANEX.Standalone.NET.Impresion.WPF");
            ProcesosSO.InterrumpirProcesosWindows(NombreProcesoTaskBarNF);
            ProcesosSO.InterrumpirProcesosWindows("co.gov.FENDANEX.Standalone.NETFramework.Biometricos.WPF");
        }

        /// <summary>
        /// Restarts only the main Bridge and the .NET Framework taskbar; the WPF processes stopped
        /// above are not started again here.
        /// </summary>
        [SupportedOSPlatform("windows")]
        private static void IniciarProcesosBridge()
        {
            IniciarProcesoStandalone();
            IniciarProcesoTaskBarNF();
        }

        [SupportedOSPlatform("windows")]
        public static void IniciarProcesoStandalone()
        {
            // The path is relative to the working directory, one level up from it.
            ProcesosSO.EjecutarEXE($"..\\{NombreProcesoStandalone}.exe", string.Empty, false);
        }

        [SupportedOSPlatform("windows")]
        public static void IniciarProcesoTaskBarNF()
        {
            ProcesosSO.EjecutarEXE($"..\\NetFramework\\{NombreProcesoTaskBarNF}.exe", string.Empty, false);
        }

        /// <summary>
        /// Descarga la última versión disponible desde Azure File Share con reintentos y fallback a versión anterior.
        /// </summary>
        /// <param name="configuration">Configuración del cliente</param>
        /// <param name="ultimaVersion">Información de la última versión disponible</param>
        /// <returns>Sin inventario => 0, exitoso => número de archivos descargados</returns>
        [SupportedOSPlatform("windows")]
        public static int DescargarUltimaVersion(IntegrityCheckerConfiguration configuration, UltimaVersionResponse ultimaVersion, Action<DownloadProgress>? onProgress = null)
        {
            // Reloads the stored inventory so the hashLocal values saved by the last
            // ValidarIntegridad are available for comparison.
            _versionActual = GetLocalInventory();

            // Si no hay inventario local, obtener el inventario remoto de la versión actual
            if (_versionActual == null && !string.IsNullOrEmpty(configuration.CurrentVersion) && !string.IsNullOrEmpty(configuration.SelectedVersionEndpoint))
            {
                LogControl.RegisterLogFile("(Actualizador) => Inventario local vacío. Consultando inventario de la versión actual en servidor...", LogControl.LogTypeMessages.Warning);

                // A failed fetch is only logged; _versionActual stays null and the method returns
                // 0 below.
                try
                {
                    _versionActual = _proxyVersionSolicitada.GetByParam(string.Format(configuration.SelectedVersionEndpoint, RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.BaseEndPoint)), new VersionSolicitadaRequest() { idProveedor = _idProveedor, version = configuration.CurrentVersion }, "");

                    LogControl.RegisterLogFile($"(Actualizador) => Inventario remoto obtenido. Archivos: {_versionActual?.archivos?.Count()}", LogControl.LogTypeMessages.Info);
                }
                catch (Exception ex)
                {
                    LogControl.RegisterLogFile($"(Actualizador) => No se pudo obtener el inventario remoto: {ex.Message}. Se descargará la versión completa con fallback a versión anterior.", LogControl.LogTypeMessages.Warning);
                }
            }

            // Returns before stopping any process or setting the update flag, so nothing needs
            // undoing.
            if (_versionActual == null)
            {
                LogControl.RegisterLogFile("(Actualizador) => No hay inventario disponible para comparar. No se puede determinar qué archivos actualizar.", LogControl.LogTypeMessages.Error);
                return 0;
            }

            var archivosDescargar = new List<ArchivoResponse>();
            // Lets the finally block restart processes only once they have actually been stopped.
            bool bridgeInterrumpido = false;

            try
            {
                // Activar flag de actualización en progreso
                _actualizacionEnProgreso = true;

                LogControl.RegisterLogFile("(Actualizador) => Iniciando proceso de actualización...", LogControl.LogTypeMessages.Info);

                // 1. Interrumpir procesos del Bridge
                InterrumpirProcesosBridge();
                // Set only after InterrumpirProcesosBridge returns, so if stopping throws, the
                // finally block does not start processes.
                bridgeInterrumpido = true;
                LogControl.RegisterLogFile("(Actualizador) => Procesos del Bridge interrumpidos correctamente", LogControl.LogTypeMessages.Info);

                // 2. Comparar inventarios y determinar archivos a descargar
                var archivosLocalesInventario = new[] { "https-config.xml" };

                foreach (var file in ultimaVersion.archivos)
                {
                    // Matched by name suffix, ignoring case; such files are never downloaded and
                    // are marked as matching, because they hold local settings.
                    if (archivosLocalesInventario.Any(a => file.nombre.EndsWith(a, StringComparison.OrdinalIgnoreCase)))
                    {
                        file.hashLocal = file.hash;
                        continue;
                    }

                    // Matched by exact, case-sensitive name, so an entry whose name differs only
                    // in case counts as new.
                    var archivoLocal = _versionActual.archivos.FirstOrDefault(r => r.nombre.Equals(file.nombre));

                    if (archivoLocal == null)
                    {
                        LogControl.RegisterLogFile($"(Actualizador) => Archivo nuevo detectado: {file.nombre}", LogControl.LogTypeMessages.Info);
                        archivosDescargar.Add(file);
                    }
                    else
                    {
                        // Prefers the hash measured on disk. If hashLocal is "C" because the file
                        // was changed locally and the new hash is "A", the file is downloaded even
                        // when the old inventory also said "A"; with an empty hashLocal the old
                        // inventory hash is used.
                        string localHash = string.IsNullOrEmpty(archivoLocal.hashLocal) ? archivoLocal.hash : archivoLocal.hashLocal;

                        if (localHash != file.hash)
                        {
                            LogControl.RegisterLogFile($"(Actualizador) => Archivo modificado detectado: {file.nombre}", LogControl.LogTypeMessages.Info);
                            archivosDescargar.Add(file);
                        }
                    }

                    // Every entry in the new inventory is marked as matching its expected hash,
                    // since the disk should hold that content after replacement; the marks are
                    // saved at SetLocalInventory below.
                    file.hashLocal = file.hash;
                }

                // A version such as "2.3.4" gets "2.3.3" as fallback; the first patch of a line,
                // such as "2.3.0", gets none.
                string? versionAnterior = ObtenerVersionAnterior(ultimaVersion.version);
                if (versionAnterior != null)
                {
                    LogControl.RegisterLogFile($"(Actualizador) => Versión anterior disponible para fallback: {versionAnterior}", LogControl.LogTypeMessages.Info);
                }

                // 3. Descargar archivos de la nueva versión (con reintentos y fallback)
                DescargarArchivos(archivosDescargar, configuration, ultimaVersion.version, versionAnterior, onProgress);

                // 4. Reemplazar archivos antiguos por los nuevos
                ReemplazarArchivos();

                // Actualizar inventario local
                _versionActual.vigencia = null;
                // Clearing vigencia makes the next ValidarIntegridad see an expiry change and
                // rewrite the configuration.
                _versionActual.estadoMigracion = ultimaVersion.estadoMigracion;
                // The old list is replaced entirely by the new version's list, including entries
                // that were not downloaded.
                _versionActual.archivos = ultimaVersion.archivos;
                SetLocalInventory(_versionActual);

                LogControl.RegisterLogFile($"(Actualizador) => Actualización completada exitosamente a versión {ultimaVersion.version}", LogControl.LogTypeMessages.Info);

                // Counts only the files picked for download, so an update with nothing changed
                // also returns 0, the same value as the no-inventory case.
                return archivosDescargar.Count;
            }
            catch (Exception ex)
            {
                // Logged and rethrown; the stored inventory has not been replaced, so the next run
                // compares against the old one.
                LogControl.RegisterLogFile($"(Actualizador) => Error durante actualización: {ex.Message}. Se mantendrá la versión actual. StackTrace: {ex.StackTrace}", LogControl.LogTypeMessages.Error);
                throw;
            }
            finally
            {
                // Siempre reiniciar procesos y desactivar flag, independientemente del resultado
                if (bridgeInterrumpido)
                {
                    LogControl.RegisterLogFile("(Actualizador) => Reiniciando procesos del Bridge...", LogControl.LogTypeMessages.Info);
                    // Runs on success and on failure, once the processes have been stopped.
                    IniciarProcesosBridge();
                }

                // Cleared last, after the restart, so ActualizacionEnProgreso stays true for the
                // whole update.
                _actualizacionEnProgreso = false;
            }
        }

        /// <summary>
        /// Builds a downloader for "{AzureDirectoryPrefix}/{version}" with an optional fallback
        /// directory, checks the connection, checks that every target path stays inside the temp
        /// folder, then blocks until the downloads finish. Any failure throws to
        /// DescargarUltimaVersion.
        /// </summary>
        [SupportedOSPlatform("windows")]
        private static void DescargarArchivos(IEnumerable<ArchivoResponse> archivos, IntegrityCheckerConfiguration configuration, string version, string? versionFallback = null, Action<DownloadProgress>? onProgress = null)
        {
            // Returns early for an empty list, before any connection is attempted, so an update
            // with no changes never reaches the share.
            var totalFiles = archivos.Count();

            if (totalFiles == 0)
            {
                LogControl.RegisterLogFile("(Actualizador) => No hay archivos para descargar", LogControl.LogTypeMessages.Info);
                return;
            }

            LogControl.RegisterLogFile($"(Actualizador) => Preparando descarga de {totalFiles} archivo(s) para versión {version}", LogControl.LogTypeMessages.Info);

            // With prefix "releases" and fallback "2.3.3" this gives "releases/2.3.3"; with no
            // fallback version the downloader gets null.
            var directorioFallback = !string.IsNullOrEmpty(versionFallback)
                ? $"{configuration.AzureDirectoryPrefix}/{versionFallback}"
                : null;

            if (directorioFallback != null)
            {
                LogControl.RegisterLogFile($"(Actualizador) => Directorio fallback configurado: {directorioFallback}", LogControl.LogTypeMessages.Info);
            }

            var downloader = new AzureFileShareDownloader(
                configuration.AzureStorageAccountName,
                configuration.AzureStorageKey,
                configuration.AzureFileShareName,
                $"{configuration.AzureDirectoryPrefix}/{version}",
                directorioFallback
            );

            LogControl.RegisterLogFile("(Actualizador) => Validando conexión con Azure File Share...", LogControl.LogTypeMessages.Info);
            // Blocks on the async check; a false result is turned into an exception so the
            // caller's catch and finally blocks run.
            var conexionValida = downloader.ValidarConexionAsync().GetAwaiter().GetResult();

            if (!conexionValida)
            {
                throw new InvalidOperationException("No se pudo establecer conexión con Azure File Share.");
            }

            LogControl.RegisterLogFile($"(Actualizador) => Conexión exitosa con Azure File Share: {configuration.AzureFileShareName}", LogControl.LogTypeMessages.Info);

            // Same folder that ReemplazarArchivos reads, derived from the shared GUID name.
            string tempDirectory = Path.Combine(Path.GetTempPath(), _tempDownloadFolder);

            // Every name is checked before any download starts, so one bad name aborts the update
            // with nothing written to the temp folder.
            foreach (var archivo in archivos)
            {
                if (!EstaDentroDeDirectorio(tempDirectory, archivo.nombre))
                {
                    throw new InvalidOperationException($"Ruta de archivo fuera del directorio de descarga: {archivo.nombre}");
                }
            }

            IProgress<DownloadProgress>? progress = null;
            if (onProgress != null)
            {
                // Progress<T> captures the current SynchronizationContext, if any, and posts
                // callbacks to it or to the thread pool, so onProgress may run on another thread
                // than the download.
                progress = new Progress<DownloadProgress>(p => onProgress(p));
            }

            var descargarTask = downloader.DescargarArchivosAsync(archivos, tempDirectory, progress);
            // Blocks until every file is downloaded; an exception from the task surfaces here
            // unwrapped.
            descargarTask.GetAwaiter().GetResult();

            LogControl.RegisterLogFile($"(Actualizador) => Descarga completada: {totalFiles} archivo(s) descargado(s) exitosamente", LogControl.LogTypeMessages.Info);
        }

        /// <summary>
        /// The downloaded tree mirrors the server names: NET8 and NF, each possibly with a "{id}
        /// {proveedor}" subfolder. Each provider subfolder is merged into its parent first,
        /// overwriting same-named files, then NET8 is copied to "..\" and NF to "..\NetFramework".
        /// The order matters: merging first makes provider files win over shared ones.
        /// </summary>
        [SupportedOSPlatform("windows")]
        private static void ReemplazarArchivos()
        {
            LogControl.RegisterLogFile("(Actualizador) => Iniciando reemplazo de archivos...", LogControl.LogTypeMessages.Info);

            string tempDirectory = $"{Path.GetTempPath()}\\{_tempDownloadFolder}\\";

            // Provider files are flattened into NET8 before that folder is copied, matching how
            // ValidarIntegridad strips the provider folder from names.
            if (Directory.Exists($"{tempDirectory}\\NET8\\{_idProveedor} {_proveedor}"))
            {
                LogControl.RegisterLogFile("(Actualizador) => Copiando archivos del proveedor .NET 8...", LogControl.LogTypeMessages.Info);
                CopyDirectory($"{tempDirectory}\\NET8\\{_idProveedor} {_proveedor}", $"{tempDirectory}\\NET8");
                Directory.Delete($"{tempDirectory}\\NET8\\{_idProveedor} {_proveedor}", true);
                LogControl.RegisterLogFile("(Actualizador) => Archivos del proveedor .NET 8 copiados exitosamente", LogControl.LogTypeMessages.Info);
            }

            if (Directory.Exists($"{tempDirectory}\\NET8"))
            {
                LogControl.RegisterLogFile("(Actualizador) => Copiando archivos .NET 8...", LogControl.LogTypeMessages.Info);
                // Copies into the parent of the working directory, overwriting existing files;
                // files the new version no longer lists are left in place.
                CopyDirectory($"{tempDirectory}\\NET8", "..\\");
                Directory.Delete($"{tempDirectory}\\NET8", true);
                LogControl.RegisterLogFile("(Actualizador) => Archivos .NET 8 copiados exitosamente", LogControl.LogTypeMessages.Info);
            }

            if (Directory.Exists($"{tempDirectory}\\NF\\{_idProveedor} {_proveedor}"))
            {
                LogControl.RegisterLogFile("(Actualizador) => Copiando archivos del proveedor .NET Framework...", LogControl.LogTypeMessages.Info);
                CopyDirectory($"{tempDirectory}\\NF\\{_idProveedor} {_proveedor}", $"{tempDirectory}\\NF");
                Directory.Delete($"{tempDirectory}\\NF\\{_idProveedor} {_proveedor}", true);
                LogControl.RegisterLogFile("(Actualizador) => Archivos del proveedor .NET Framework copiados exitosamente", LogControl.LogTypeMessages.Info);
            }

            if (Directory.Exists($"{tempDirectory}\\NF"))
            {
                LogControl.RegisterLogFile("(Actualizador) => Copiando archivos .NET Framework...", LogControl.LogTypeMessages.Info);
                // .NET Framework files go to "..\NetFramework", matching the "NetFramework\" names
                // ValidarIntegridad checks.
                CopyDirectory($"{tempDirectory}\\NF", "..\\NetFramework");
                Directory.Delete($"{tempDirectory}\\NF", true);
                LogControl.RegisterLogFile("(Actualizador) => Archivos .NET Framework copiados exitosamente", LogControl.LogTypeMessages.Info);
            }

            // Limpiar carpeta temporal, si alguna descarga la creó
            if (Directory.Exists($"{tempDirectory}"))
            {
                // Removes whatever is left, such as downloaded files outside NET8 and NF, which
                // are never copied.
                Directory.Delete($"{tempDirectory}", true);
            }
            LogControl.RegisterLogFile("(Actualizador) => Reemplazo de archivos completado exitosamente", LogControl.LogTypeMessages.Info);
        }

        /// <summary>
        /// Resolves both paths to absolute form and checks the prefix case-insensitively. The
        /// trailing separator stops "C:\app2\x" from passing for base "C:\app". An empty base
        /// counts as the working directory, and an absolute rutaRelativa is taken as it stands by
        /// Path.Combine and judged directly.
        /// </summary>
        private static bool EstaDentroDeDirectorio(string directorioBase, string rutaRelativa)
        {
            string baseCompleta = Path.GetFullPath(string.IsNullOrEmpty(directorioBase) ? "." : directorioBase);
            if (!baseCompleta.EndsWith(Path.DirectorySeparatorChar))
            {
                baseCompleta += Path.DirectorySeparatorChar;
            }

            string rutaCompleta = Path.GetFullPath(Path.Combine(baseCompleta, rutaRelativa));
            return rutaCompleta.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Decrements the last dot-separated part: "2.3.10" gives "2.3.9" and "5" gives "4". A last
        /// part that is zero, negative or not a number, as in "2.3.0" or "2.3.beta", gives null.
        /// </summary>
        private static string? ObtenerVersionAnterior(string version)
        {
            var partes = version.Split('.');
            if (!int.TryParse(partes[partes.Length - 1], out int ultimaParte) || ultimaParte <= 0)
            {
                return null;
            }

            partes[partes.Length - 1] = (ultimaParte - 1).ToString();
            return string.Join('.', partes);
        }

        /// <summary>
        /// Recursively copies every file and subfolder, creating target folders and overwriting
        /// existing files; files already in the target but absent from the source are kept. A
        /// missing source throws DirectoryNotFoundException.
        /// </summary>
        public static void CopyDirectory(string sourceDir, string targetDir)
        {
            var dir = new DirectoryInfo(sourceDir);

            if (!dir.Exists)
            {
                throw new DirectoryNotFoundException($"Directorio origen no encontrado: {sourceDir}");
            }

            if (!Directory.Exists(targetDir))
            {
                Directory.CreateDirectory(targetDir);
            }

            var files = dir.GetFiles();
            foreach (var file in files)
            {
                string targetFilePath = Path.Combine(targetDir, file.Name);
                file.CopyTo(targetFilePath, true);
                LogControl.RegisterLogFile($"(Actualizador) => Copiado: {file.Name} -> {targetFilePath}", LogControl.LogTypeMessages.Info);
            }

            var subDirs = dir.GetDirectories();
            foreach (var subDir in subDirs)
            {
                string newTargetDir = Path.Combine(targetDir, subDir.Name);
                CopyDirectory(subDir.FullName, newTargetDir);
            }
        }

        /// <summary>
        /// Unlike the inventory calls, which pass an empty token, this request sends the bearer
        /// token to a fixed path under BaseEndPoint.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public static GeocodificacionResponseGetEntity? ObtenerGeolocalizacionAT(int idAutoridad)
        {
            return _proxyGetCoordenadasAT.Get(RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.BaseEndPoint) + $"/geocoding/coordenadas-autoridad-transito/{idAutoridad}", Seguridad.GetBearerToken());
        }

        /// <summary>
        /// Sincroniza la configuración desde el ClientConfigServer del host.
        /// Consulta el endpoint configurado en ConfigSyncEndpoint, descifra la respuesta y actualiza el registro local.
        /// </summary>
        /// <returns>True si la sincronización fue exitosa</returns>
        [SupportedOSPlatform("windows")]
        public static bool SincronizarConfiguracionRemota()
        {
            // Any exception, including registry, decryption or network failures, is logged and
            // turned into false.
            try
            {
                var localConfig = GetConfiguration();

                if (string.IsNullOrEmpty(localConfig.ConfigSyncEndpoint))
                {
                    LogControl.RegisterLogFile("(Sincronización Config) => Endpoint de sincronización no configurado", LogControl.LogTypeMessages.Warning);
                    return false;
                }

                // Only scheme and host are kept, so any path in BaseEndPoint is dropped before the
                // sync endpoint is appended.
                string? baseUrl = GetBaseUrl();
                if (string.IsNullOrEmpty(baseUrl))
                {
                    LogControl.RegisterLogFile("(Sincronización Config) => No se pudo obtener la URL base", LogControl.LogTypeMessages.Error);
                    return false;
                }

                string syncUrl = baseUrl + localConfig.ConfigSyncEndpoint;

                LogControl.RegisterLogFile($"(Sincronización Config) => Consultando configuración remota: {syncUrl}", LogControl.LogTypeMessages.Info);

                var proxyEntity = new Proxy<ConfigSyncApiResponse>();
                // An IdAutoridad of 0 sends the header with an empty value.
                var headers = new Dictionary<string, string> { { "x-autoridad-id", localConfig.IdAutoridad != 0 ? localConfig.IdAutoridad.ToString() : string.Empty } };
                var apiResponse = proxyEntity.Get(syncUrl, Seguridad.GetBearerToken(), headers);

                if (apiResponse == null || string.IsNullOrEmpty(apiResponse.Data))
                {
                    LogControl.RegisterLogFile("(Sincronización Config) => El API retornó una respuesta vacía", LogControl.LogTypeMessages.Warning);
                    return false;
                }

                // Decrypted with the same key recipe as the registry values.
                string jsonDescifrado = _aes.descifrar(apiResponse.Data, Convert.ToBase64String(Encoding.UTF8.GetBytes(Seguridad.DesEncriptarSimple(RegistryTools.GetCompanyValue(RegistryTools.CompanyValue.SysRef)))), 1);

                var remoteConfig = JsonConvert.DeserializeObject<RemoteConfigurationResponse>(jsonDescifrado);

                if (remoteConfig == null)
                {
                    LogControl.RegisterLogFile("(Sincronización Config) => No se pudo deserializar la configuración remota", LogControl.LogTypeMessages.Error);
                    return false;
                }

                // A non-positive remote interval turns sync off. If the local interval is already
                // off, nothing is written and false is returned; otherwise only the interval is
                // set to 0 and saved, and the other remote fields are ignored.
                if (remoteConfig.ConfigSyncTaskMillisecondsInterval <= 0)
                {
                    if (localConfig.ConfigSyncTaskMillisecondsInterval <= 0)
                    {
                        LogControl.RegisterLogFile("(Sincronización Config) => Sincronización remota apagada, no se aplican cambios de configuración", LogControl.LogTypeMessages.Info);
                        return false;
                    }

                    localConfig.ConfigSyncTaskMillisecondsInterval = 0;
                    SetConfiguration(localConfig);

                    LogControl.RegisterLogFile("(Sincronización Config) => Sincronización remota desactivada por configuración remota", LogControl.LogTypeMessages.Info);
                    return true;
                }

                // Checked only after the off case, so a response that turns sync off is accepted
                // even with empty fields.
                if (!ValidarConfiguracionRemota(remoteConfig))
                {
                    LogControl.RegisterLogFile("(Sincronización Config) => La configuración remota contiene campos vacíos o inválidos", LogControl.LogTypeMessages.Error);
                    return false;
                }
                // Only the fields assigned below are taken from the server; the rest, such as
                // CurrentVersion, LogPath, HasIntegrity and ConfigSyncEndpoint, keep their local
                // values.
                localConfig.UpdaterFlag = remoteConfig.UpdaterFlag;
                localConfig.IntegrityFlag = remoteConfig.IntegrityFlag;
                localConfig.GeoRefFlag = remoteConfig.GeoRefFlag;
                localConfig.SelectedVersionEndpoint = remoteConfig.SelectedVersionEndpoint;
                localConfig.LatestVersionEndpoint = remoteConfig.LatestVersionEndpoint;
                localConfig.AzureStorageAccountName = remoteConfig.AzureStorageAccountName;
                localConfig.AzureStorageKey = remoteConfig.AzureStorageKey;
                localConfig.AzureFileShareName = remoteConfig.AzureFileShareName;
                localConfig.AzureDirectoryPrefix = remoteConfig.AzureDirectoryPrefix;
                localConfig.UpdaterTaskMillisecondsInterval = remoteConfig.UpdaterTaskMillisecondsInterval;
                localConfig.GeolocationTaskMillisecondsInterval = remoteConfig.GeolocationTaskMillisecondsInterval;
                localConfig.IntegrityTaskMillisecondsInterval = remoteConfig.IntegrityTaskMillisecondsInterval;
                localConfig.DataRetentionDays = remoteConfig.DataRetentionDays;
                localConfig.GemBoxLic = remoteConfig.GemBoxLic;
                localConfig.ConfigSyncTaskMillisecondsInterval = remoteConfig.ConfigSyncTaskMillisecondsInterval;

                // Saved before the tech mode is examined, so a malformed EstadoMigracion does not
                // block the configuration update.
                SetConfiguration(localConfig);

                // Actualizar EstadoMigracion (TechMode) si viene en la respuesta
                if (!string.IsNullOrEmpty(remoteConfig.EstadoMigracion))
                {
                    // Accepts exactly four characters, each '0' or '1': "1010" is stored, while
                    // "101" or "10a0" is logged and skipped.
                    if (remoteConfig.EstadoMigracion.Length == 4 && remoteConfig.EstadoMigracion.All(c => c == '0' || c == '1'))
                    {
                        SetTechMode(remoteConfig.EstadoMigracion);
                        LogControl.RegisterLogFile($"(Sincronización Config) => TechMode actualizado desde configuración remota: {remoteConfig.EstadoMigracion}", LogControl.LogTypeMessages.Info);
                    }
                    else
                    {
                        LogControl.RegisterLogFile($"(Sincronización Config) => EstadoMigracion recibido con formato inválido, se ignora: '{remoteConfig.EstadoMigracion}'", LogControl.LogTypeMessages.Warning);
                    }
                }

                LogControl.RegisterLogFile("(Sincronización Config) => Configuración sincronizada exitosamente", LogControl.LogTypeMessages.Info);
                return true;
            }
            catch (Exception ex)
            {
                LogControl.RegisterLogFile($"(Sincronización Config) => Error: {ex.Message}", LogControl.LogTypeMessages.Error);
                return false;
            }
        }

        /// <summary>
        /// Stops at the first empty or non-positive field and logs only that field.
        /// DataRetentionDays, the flags and ConfigSyncTaskMillisecondsInterval are not checked
        /// here; the caller has already ensured the last is positive.
        /// </summary>
        private static bool ValidarConfiguracionRemota(RemoteConfigurationResponse config)
        {
            if (string.IsNullOrEmpty(config.SelectedVersionEndpoint))
            {
                LogControl.RegisterLogFile("(Sincronización Config) => Campo vacío: SelectedVersionEndpoint", LogControl.LogTypeMessages.Warning);
                return false;
            }

            if (string.IsNullOrEmpty(config.LatestVersionEndpoint))
            {
                LogControl.RegisterLogFile("(Sincronización Config) => Campo vacío: LatestVersionEndpoint", LogControl.LogTypeMessages.Warning);
                return false;
            }

            if (string.IsNullOrEmpty(config.AzureStorageAccountName))
            {
                LogControl.RegisterLogFile("(Sincronización Config) => Campo vacío: AzureStorageAccountName", LogControl.LogTypeMessages.Warning);
                return false;
            }

            if (string.IsNullOrEmpty(config.AzureStorageKey))
            {
                LogControl.RegisterLogFile("(Sincronización Config) => Campo vacío: AzureStorageKey", LogControl.LogTypeMessages.Warning);
                return false;
            }

            if (string.IsNullOrEmpty(config.AzureFileShareName))
            {
                LogControl.RegisterLogFile("(Sincronización Config) => Campo vacío: AzureFileShareName", LogControl.LogTypeMessages.Warning);
                return false;
            }

            if (string.IsNullOrEmpty(config.AzureDirectoryPrefix))
            {
                LogControl.RegisterLogFile("(Sincronización Config) => Campo vacío: AzureDirectoryPrefix", LogControl.LogTypeMessages.Warning);
                return false;
            }

            if (string.IsNullOrEmpty(config.GemBoxLic))
            {
                LogControl.RegisterLogFile("(Sincronización Config) => Campo vacío: GemBoxLic", LogControl.LogTypeMessages.Warning);
                return false;
            }

            // The three task intervals must be positive; zero or a negative value rejects the
            // whole remote configuration, unlike the sync interval, where it means off.
            if (config.UpdaterTaskMillisecondsInterval <= 0)
            {
                LogControl.RegisterLogFile("(Sincronización Config) => Campo inválido: UpdaterTaskMillisecondsInterval", LogControl.LogTypeMessages.Warning);
                return false;
            }

            if (config.GeolocationTaskMillisecondsInterval <= 0)
            {
                LogControl.RegisterLogFile("(Sincronización Config) => Campo inválido: GeolocationTaskMillisecondsInterval", LogControl.LogTypeMessages.Warning);
                return false;
            }

            if (config.IntegrityTaskMillisecondsInterval <= 0)
            {
                LogControl.RegisterLogFile("(Sincronización Config) => Campo inválido: IntegrityTaskMillisecondsInterval", LogControl.LogTypeMessages.Warning);
                return false;
            }

            return true;
        }
    }
}
