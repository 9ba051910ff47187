using co.gov.FENDANEX.Standalone.NET.Common.DTO;
using co.gov.FENDANEX.Standalone.NET.Common.Utilities;
using System.Diagnostics;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using System.Security.AccessControl;
using System.Security.Principal;
using Process = System.Diagnostics.Process;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities
{
    public static class ProcesosSO
    {
        private static class User32
        {
            internal const int SW_MAXIMIZE = 3;

            [DllImport("User32.dll", SetLastError = false)]
            internal static extern IntPtr SetForegroundWindow(IntPtr hWnd);

            [DllImport("user32.dll")]
            internal static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

            internal static readonly IntPtr InvalidHandleValue = IntPtr.Zero;
        }

        /// <summary>
        /// Metodo para ejecutar un archivo EXE
        /// </summary>
        /// <param name="nombreArchivoEXE">Parametro de entrada para el nombre del archivo EXE</param>
        /// <param name="argumentosLineaComandos">Parametro de entrada para los argumentos a enviar</param>
        /// <param name="esperarParaSalir">Parametro de entrada para indicar si se debe esperar a que el proceso finalice</param>
        [SupportedOSPlatform("windows")]
        public static bool EjecutarEXE(string nombreArchivoEXE, string argumentosLineaComandos = "", bool esperarParaSalir = true)
        {
            try
            {
                Process? proceso = Process.Start(new ProcessStartInfo
                {
                    FileName = nombreArchivoEXE,
                    Arguments = argumentosLineaComandos,
                    WorkingDirectory = Path.GetDirectoryName(nombreArchivoEXE),
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                    CreateNoWindow = true,
                });

                try
                {
                    // Verificar si el proceso se inició correctamente
                    if (proceso == null)
                    {
                        EventLog.WriteEntry("ProcesosSO", $"No se pudo iniciar el proceso: {nombreArchivoEXE}");
                        return false;
                    }

                    if (esperarParaSalir)
                    {
                        // Both streams are read while the program runs, so it never waits on a full pipe.
                        Task<string> errorRead = proceso.StandardError.ReadToEndAsync();
                        proceso.StandardOutput.ReadToEnd();
                        proceso.WaitForExit();

                        // Verificar el código de salida del proceso
                        if (proceso!.ExitCode != 0)
                        {
                            string errorOutput = errorRead.Result;
                            System.Diagnostics.EventLog.WriteEntry("ProcesosSO", $"Error al ejecutar {nombreArchivoEXE}. Código: {proceso.ExitCode}. Error: {errorOutput}");
                            return false;
                        }
                    }
                }
                finally
                {
                    proceso?.Dispose();
                }

                return true;
            }
            catch (Exception ex)
            {
                System.Diagnostics.EventLog.WriteEntry("ProcesosSO", $"Error al ejecutar {nombreArchivoEXE}: " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Metodo para conceder permisos de acceso a un directorio de windows
        /// </summary>
        /// <param name="path">Parametro de entrada para la ruta</param>
        [SupportedOSPlatform("windows")]
        public static void GrantAccessDirectory(string path)
        {
            try
            {
                // Lógica para conceder permiso al grupo 'Everyone' en el sistema de archivos
                if (Directory.Exists(path))
                {
                    DirectoryInfo directoryInfo = new(path);
                    directoryInfo.Attributes = directoryInfo.Attributes & ~FileAttributes.ReadOnly;

                    // Obtén las reglas de seguridad actuales
                    DirectorySecurity security = directoryInfo.GetAccessControl();

                    // Agregar un nuevo permiso al grupo 'Everyone'
                    SecurityIdentifier everyone = new(WellKnownSidType.WorldSid, null);  // Everyone

                    security.AddAccessRule(new FileSystemAccessRule(everyone, FileSystemRights.FullControl,
                        InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
                        PropagationFlags.None, AccessControlType.Allow));

                    // Aplica los cambios al objeto DirectorySecurity
                    directoryInfo.SetAccessControl(security);
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.EventLog.WriteEntry("co.gov.RUNT.Standalone.NET.Common.Utilities.ProcesosSO -> GrantAccessDirectory()", "Error al conceder permisos en el directorio de carpetas (Brimerel y Proveedor Biometrico): " + ex.Message);
            }
        }

        /// <summary>
        /// Metodo para conceder permisos de acceso a una subclave de registro de windows
        /// </summary>
        /// <param name="subKey">Parametro de entrada para la subclave de windows a la que se le van a conceder los permisos</param>
        [SupportedOSPlatform("windows")]
        public static void GrantAccessRegistry(string subKey)
        {
            try
            {
                // Logica para conceder permisos a la subclave de registro de windows al grupo 'Everyone'
                // Abre el registro de windows y obtén la subclave para trabajar con los permisos
                Microsoft.Win32.RegistryKey? key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(subKey, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree);

                if (key != null)
                {
                    // Obtén el SID del grupo "Everyone"
                    SecurityIdentifier everyoneSid = new(WellKnownSidType.WorldSid, null);

                    // Traducir el SID a una cuenta de Windows (NTAccount)
                    NTAccount everyoneAccount = everyoneSid.Translate(typeof(NTAccount)) as NTAccount;

                    if (everyoneAccount != null)
                    {
                        // Obtén la seguridad de la clave de registro
                        RegistrySecurity security = key.GetAccessControl();

                        // Agregar una regla de acceso que otorgue permisos totales (control total) al grupo "Everyone"
                        RegistryAccessRule accessRule = new(everyoneAccount.ToString(),                // Usar el nombre del grupo Everyone
                                                            RegistryRights.FullControl,                 // Permisos de control total
                                                            InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit, // Heredar a subclaves
                                                            PropagationFlags.None,                      // Sin propagación
                                                            AccessControlType.Allow);                   // Permitir acceso

                        // Añade la regla de seguridad
                        security.AddAccessRule(accessRule);

                        // Aplica los cambios de seguridad a la subclave
                        key.SetAccessControl(security);
                    }
                    else
                    {
                        throw new Exception($"Error al resolver account. (subKey '{subKey}')");
                    }
                }
                else
                {
                    throw new Exception($"No se encontró RegistryKey para la subKey '{subKey}'");
                }
            }
            catch (Exception ex)
            {
                System.Diagnostics.EventLog.WriteEntry("co.gov.RUNT.Standalone.NET.Common.Utilities.ProcesosSO -> GrantAccessRegistry()", "Error al conceder permisos en el registro de windows: " + ex.Message);
            }
        }

        /// <summary>
        /// Metodo para interrumpir o cerrar un proceso de Windows
        /// </summary>
        /// <param name="nombreProceso">Parametro de entrada para estipular que proceso se quiere cerrar</param>
        [SupportedOSPlatform("windows")]
        public static bool InterrumpirProcesosWindows(string nombreProceso)
        {
            try
            {
                Process[] process = Process.GetProcessesByName(nombreProceso);
                foreach (Process p in process)
                {
                    p.Kill();
                }
                return true;
            }
            catch (Exception ex)
            {
                System.Diagnostics.EventLog.WriteEntry("co.gov.RUNT.Standalone.NET.Common.Libraries.Tools.ProcesosSO -> InterrumpirProcesosWindows()", ex.Message);
                return false;
            }
        }

        public static void ColocarProcesoEnPrimerPlano(int idProveedor)
        {
            switch (idProveedor)
            {
                case 1:
                case 4:
                case 5:
                case 6:
                    IntPtr hWindowForEngines = Process.GetProcessesByName("co.gov.RUNT.Standalone.NET.SetUp.BridgeRunt2").FirstOrDefault()?.MainWindowHandle ?? User32.InvalidHandleValue;

                    if (hWindowForEngines == User32.InvalidHandleValue)
                    {
                        return;
                    }

                    User32.SetForegroundWindow(hWindowForEngines);

                    break;

                case 2:
                case 3:
                    {
                        IntPtr hWindow = Process.GetProcessesByName("co.gov.RUNT.Standalone.NET.Biometricos.WPF").FirstOrDefault()?.MainWindowHandle ?? User32.InvalidHandleValue;

                        if (hWindow == User32.InvalidHandleValue)
                        {
                            return;
                        }

                        User32.SetForegroundWindow(hWindow);
                        break;
                    }
            }
        }

        /// <summary>
        /// Metodo para verificar si el proceso del Integrity Checker esta corriendo
        /// </summary>
        public static bool IsIntegrityCheckerRunning()
        {
            Process[] integrityCheck = Process.GetProcessesByName("co.gov.RUNT.Standalone.NET.SetUp.IntegrityChecker");

            return integrityCheck.Count() > 0;
        }

        /// <summary>
        /// Método generico validar que un proceso en especifico se ha ejecutado
        /// </summary>
        public static bool IsProcessRunning(string nombreProceso) => Process.GetProcessesByName(nombreProceso).Length > 0;

        /// <summary>
        /// Metodo para obtener los adaptadores de red activos en el equipo
        /// </summary>
        public static List<NetworkAdapterInfo> GetNetworkInfo()
        {
            List<NetworkAdapterInfo> adapters = [];

            var interfaces = NetworkInterface.GetAllNetworkInterfaces()
                .Where(ni => ni.OperationalStatus == OperationalStatus.Up && ni.NetworkInterfaceType != NetworkInterfaceType.Loopback)
                .GroupBy(ni => ni.Name)
                .OrderBy(g => g.Key);

            foreach (var networkInterface in interfaces)
            {
                NetworkAdapterInfo adapterInfo = new()
                {
                    Name = networkInterface.Key
                };

                foreach (NetworkInterface adapter in networkInterface)
                {
                    var mac = string.Join("-", adapter.GetPhysicalAddress().GetAddressBytes().Select(b => b.ToString("X2")));
                    adapterInfo.Mac = mac;
                    var ips = adapter.GetIPProperties().UnicastAddresses
                    .Where(addr => addr.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                    .Select(addr => addr.Address.ToString());

                    if (ips.Any())
                    {
                        foreach (string ip in ips)
                        {
                            if (adapterInfo.Ip.Equals(string.Empty))
                            {
                                adapterInfo.Ip = ip;
                            }
                        }
                    }
                }

                adapters.Add(adapterInfo);
            }

            return adapters;
        }

        public static Assembly LoadAssembly(string assemblyPath)
        {
            return Assembly.LoadFrom(assemblyPath);
        }
    }
}
