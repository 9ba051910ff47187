using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.Biometricos;
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.Versioning;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos
{
    /// <summary>
    /// Provider that runs the biometric capture in a separate WPF executable and reads its result
    /// back from a temp file, instead of calling the provider class in this process.
    /// </summary>
    public class ProveedorWpf : Proveedor
    {
        public ProveedorWpf()
        {

        }

        /// <summary>
        /// Loads the provider assembly, type and instance right away. Any failure in Load
        /// propagates out of the constructor.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public ProveedorWpf(string providerName, string providerDll, string providerClass)
        {
            Load(providerName, providerDll, providerClass);
        }


        /// <summary>
        /// Runs enrolment in the capture executable. On success it returns the first line of the
        /// result file and stores the captured fields for the read-once properties. Any exception
        /// is logged and returned as a Spanish error text; nothing is thrown to the caller.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public override string Enrolar<TSecureTool, TWindowsTool>(string trama)
        {
            var _logger = new TWindowsTool();
            try
            {
                // CREA UN ARCHIVO EN EL TEMP PARA ESCRIBIR EL RESULTADO DEL PROCESO EXPUESTO EN EL CORE.WPF,
                // ESTO YA QUE UN PROVEEDOR ES WPF Y SI LO INSTANCIAMOS HAY RETORNOAL PROCESO TRAS DE TODO EL PROCESO
                // DE BUENA MANERA PARA MANTENER EL PROCESO DE EJECUCIÓN SE DECIDE USAR ESTA METODOLOGIA.
                string pathTemp = Path.GetTempPath();
                // A GUID name keeps concurrent captures from sharing one result file. Only the
                // bare file name goes to the child process, so it must resolve it against the same
                // temp folder.
                string nameFileTemp = Guid.NewGuid().ToString() + ".txt";

                // Creates the file empty before launch, so ReadAllLines below finds it even if the
                // child writes nothing.
                StreamWriter sw = File.AppendText(pathTemp + nameFileTemp);
                sw.Write("");
                sw.Flush();
                sw.Close();

                // Stays empty when the result file has no lines or the provider type did not load.
                string response = "";
                // Armar argumentos.
                string argumentos = string.Format("{0}/{1}/1/{2}/{3}/{4}",
                    trama, nameFileTemp, this._providerName, this._providerDll, this._providerClass);

                // Preparar e iniciar el proceso.
                Process p = new()
                {
                    StartInfo = new ProcessStartInfo()
                    {
                        FileName = "co.gov.FENDANEX.Standalone.NET.Biometricos.WPF.exe",
                        UseShellExecute = false,
                        RedirectStandardOutput = true,
                        CreateNoWindow = true,
                        WindowStyle = ProcessWindowStyle.Maximized
                    }
                };
                // The whole slash-joined string is passed as one argument. The child splits it by
                // position: trama, file, mode 1, name, dll, class. A slash inside trama or a path
                // shifts those positions.
                p.StartInfo.ArgumentList.Add(argumentos);

                // The executable is resolved by file name only, so it must sit in the working
                // directory or on the search path.
                p.Start();

                // Esperar por la salida del proceso.
                p.WaitForExit();

                // This read happens only after the child has exited, so the file is complete.
                var general = File.ReadAllLines(pathTemp + nameFileTemp);
                if (general.Length > 0 && _class != null)
                {
                    // Enrolment expects at least seven lines: response, two fingerprints,
                    // template, photo, signature, BC2D. Fewer lines throw an index error, which
                    // the catch below turns into error text.
                    response = general[0];

                    _Huella1 = general[1];
                    _Huella2 = general[2];
                    _Template = general[3];
                    _FOTO = general[4];
                    _FIRMA = general[5];
                    _BC2D = general[6];
                    // Hashes the provider DLL that was actually loaded, so the hash matches the
                    // code that ran the capture.
                    _HASHDLL = new TSecureTool().getHashSHA1Assembly(_class);
                }
                
                // This delete is skipped when an exception is thrown above.
                File.Delete(pathTemp+nameFileTemp);

                _logger.RegisterLogFile(string.Format("(Enrolar {0})=> Ejecucion Correcta", _providerName), LogControl.LogTypeMessages.Info);
                return response;
            }
            catch (Exception e)
            {
                _logger.RegisterLogFile(string.Format("(Excepcion en el enrolamiento {0})=>  {1} (Stack Trace)=> {2}", _providerName, e.ToString(), e.StackTrace?.ToString()), LogControl.LogTypeMessages.Error);
                return "Ha ocurrido el siguiente error en el enrolamiento: " + e.Message;
            }
        }

        /// <summary>
        /// Authentication variant. It uses mode 2 with a literal 1 in place of the trama. It
        /// expects at least two lines, response and template; any other stored fields keep their
        /// previous values.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public override string Autenticar_Ciudadano<TSecureTool, TWindowsTool>()
        {
            var _logger = new TWindowsTool();
            try
            {
                // CREA UN ARCHIVO EN EL TEMP PARA ESCRIBIR EL RESULTADO DEL PROCESO EXPUESTO EN EL CORE.WPF,
                // ESTO YA QUE UN PROVEEDOR ES WPF Y SI LO INSTANCIAMOS HAY RETORNOAL PROCESO TRAS DE TODO EL PROCESO
                // DE BUENA MANERA PARA MANTENER EL PROCESO DE EJECUCIÓN SE DECIDE USAR ESTA METODOLOGIA.
                string pathTemp = Path.GetTempPath();
                string nameFileTemp = Guid.NewGuid().ToString() + ".txt";

                StreamWriter sw = File.AppendText(pathTemp + nameFileTemp);
                sw.Write("");
                sw.Flush();
                sw.Close();

                string response = "";
                // Armar argumentos.
                string argumentos = string.Format("1/{0}/2/{1}/{2}/{3}",
                    nameFileTemp, this._providerName, this._providerDll, this._providerClass);

                // Preparar e iniciar el proceso.
                Process p = new()
                {
                    StartInfo = new ProcessStartInfo()
                    {
                        FileName = "co.gov.FENDANEX.Standalone.NET.Biometricos.WPF.exe",
                        UseShellExecute = false,
                        RedirectStandardOutput = true,
                        CreateNoWindow = true,
                        WindowStyle = ProcessWindowStyle.Maximized
                    }
                };
                p.StartInfo.ArgumentList.Add(argumentos);

                p.Start();

                // Esperar por la salida del proceso.
                p.WaitForExit();

                var general = File.ReadAllLines(pathTemp + nameFileTemp);
                if (general.Length > 0 && _class != null)
                {
                    // One line alone throws an index error, which is caught and returned as error
                    // text.
                    response = general[0];
                    _Template = general[1];
                    _HASHDLL = new TSecureTool().getHashSHA1Assembly(_class);
                }

                File.Delete(pathTemp + nameFileTemp);

                _logger.RegisterLogFile(string.Format("(Autenticar ciudadano {0})=> Ejecucion Correcta", _providerName), LogControl.LogTypeMessages.Info);
                return response;
            }
            catch (Exception e)
            {
                _logger.RegisterLogFile(string.Format("(Excepcion al autenticar ciudadano {0})=>  {1} (Stack Trace)=> {2}", _providerName, e.ToString(), e.StackTrace?.ToString()), LogControl.LogTypeMessages.Error);
                return "Ha ocurrido el siguiente error al autenticar ciudadano: " + e.Message;
            }
        }
    }
}
