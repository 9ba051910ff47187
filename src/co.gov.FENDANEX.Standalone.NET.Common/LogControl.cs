using co.gov.FENDANEX.Standalone.NET.Common.DTO;
using System.Runtime.Versioning;
using Path = System.IO.Path;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities
{
    public class LogControl
    {
        #region Atributos

        // Crear un objeto para sincronizar el acceso al archivo
        private static readonly object _lockObject = new();

        /// <summary>
        /// Obtiene la ruta configurada para guardar los logs del aplicativo
        /// </summary>
        [SupportedOSPlatform("windows")]
        private static IntegrityCheckerConfiguration config = IntegrityCheckerTool.GetConfiguration();

        /// <summary>
        /// Ruta a la cual se exportaran los logs del aplicativo
        /// </summary>
        [SupportedOSPlatform("windows")]
        private static readonly string? path = config.LogPath;

        public enum LogTypeMessages
        {
            Info,
            Warning,
            Error
        }

        #endregion

        /// <summary>
        /// Registro de errores
        /// </summary>
        /// <param name="messageLog">Mensaje que se va ha anotar dentro del log</param>
        /// <param name="logType">Tipo de log que se va a almacenar</param>
        [SupportedOSPlatform("windows")]
        public static void RegisterLogFile(string messageLog, LogTypeMessages logType)
        {
            // Usar lock para proteger el acceso al recurso compartido
            lock (_lockObject)
            {
                try
                {
                    var now = DateTime.Now;

                    System.IO.Directory.CreateDirectory(path!);

                    // Nombre de archivo diario
                    var nombre = $"BridgeRunt2_{now:yyyyMMdd}.log";
                    var fullPath = System.IO.Path.Combine(path!, nombre);

                    // Abrir con Append, permitiendo lectura compartida
                    using var fs = new FileStream(
                        fullPath,
                        FileMode.Append,
                        FileAccess.Write,
                        FileShare.ReadWrite
                    );

                    using var sw = new StreamWriter(fs);
                    sw.WriteLine($"[{now:yyyy-MM-dd HH:mm:ss}] ({logType}){messageLog}");
                    sw.Flush();
                    fs.Flush();
                }
                catch (Exception ex)
                {
                    Console.WriteLine("Error registrando el log: " + ex.Message);
                }
            }
        }

        public class LogEntry
        {
            public string DateTime { get; set; }
            public string LogLevel { get; set; }
            public string Component { get; set; }
            public string Message { get; set; }
            public string StackTrace { get; set; }
        }

        public class LogFileInfo
        {
            public required string FileName { get; set; }
            public required string FilePath { get; set; }
            public required string DisplayName { get; set; }
            public required string FileSize { get; set; }
            public required DateTime CreationDate { get; set; }
        }
    }
}
