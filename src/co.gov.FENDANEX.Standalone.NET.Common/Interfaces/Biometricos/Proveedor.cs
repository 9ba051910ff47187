/*
 * Loads a provider class from an assembly path with reflection, creates it through its public
 * parameterless constructor, and calls its ValidarDispositivo, Validar_Conectividad_Dispositivos
 * and MostrarATDP methods by name. Load must run first: until it sets _class, those three return
 * false or a default array without calling anything. Subclasses implement Enrolar and
 * Autenticar_Ciudadano and store capture results in the protected fields. The public properties
 * hand each result out once, clearing the field and returning "0" when it is empty.
 */
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos;
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos.Excepciones;
using System;
using System.IO;
using System.Reflection;
using System.Runtime.Versioning;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.Biometricos
{
    [SupportedOSPlatform("windows")]
    public abstract class Proveedor
    {
        /// <summary>
        /// Set by Load. _class and _constructor stay null when the type name or a public
        /// parameterless constructor is not found, and the reflective methods below test _class
        /// first.
        /// </summary>
        protected FileInfo _fileInfo;
        protected Assembly _assembly;
        protected System.Type _class;
        protected ConstructorInfo _constructor;
        protected object _instance;
        protected string _providerName;
        protected string _providerDll;
        protected string _providerClass;

        /// <summary>
        /// Capture results start as "FAIL", so a property read before any capture returns "FAIL"
        /// rather than "0". ProveedorWpf overwrites them with lines from its helper output file.
        /// Example: a fresh _Template makes Template return "FAIL", then "0" on the next read.
        /// </summary>
        protected string _Template = "FAIL";
        protected string _Huella1 = "FAIL";
        protected string _Huella2 = "FAIL";
        protected string _BC2D = "FAIL";
        protected string _FOTO = "FAIL";
        protected string _FIRMA = "FAIL";
        protected string _HASHDLL = "FAIL";

        private readonly string VACIO = "0";

        protected Proveedor() { }

        /// <summary>
        /// ValidarDispositivo reports a connected device only when the provider's result converts
        /// to exactly this value.
        /// </summary>
        protected static readonly int DISPOSITIVO_CONECTADO = 1;

        // ESTOS ATRIBUTOS SON DE CADA IMPLEMENTACIÓN DE CADA PROVEEDOR

        public abstract string Autenticar_Ciudadano<TSecureTool,TWindowsTool>() where TSecureTool: ISecureTool, new() where TWindowsTool: IForm, new();

        /// <summary>
        /// ProveedorWpf builds TSecureTool and TWindowsTool with new() inside these operations,
        /// which the constraints permit.
        /// </summary>
        public abstract string Enrolar<TSecureTool,TWindowsTool>(string trama) where TSecureTool : ISecureTool, new() where TWindowsTool : IForm, new();

        public string ProviderName
        {
            get { return _providerName; }
            protected set { _providerName = value; }
        }

        /// <summary>
        /// The three names are stored only after loading, so if ProcesosSO.LoadAssembly throws, the
        /// name fields keep their previous values.
        /// </summary>
        public void Load(
                string providerName,
                string providerDll,
                string providerClass)
        {
            _fileInfo = new FileInfo(providerDll);
            _assembly = ProcesosSO.LoadAssembly(_fileInfo.FullName);
            // Assembly.GetType returns null for a name it cannot find, so providerClass must be
            // the namespace-qualified type name.
            _class = _assembly.GetType(providerClass);

            if (_class != null)
                _constructor = _class.GetConstructor(new Type[] { });

            // Without a constructor no instance is made, and later Invoke calls pass a null
            // target, which only static provider methods accept.
            if (_constructor != null)
                _instance = _constructor.Invoke(new object[] { });

            _providerName = providerName;
            _providerClass = providerClass;
            _providerDll = providerDll;
        }

        /// <summary>
        /// Returns false when the class or the method is missing. Reflection or provider errors are
        /// logged and rethrown as ActiveFendanexException.
        /// </summary>
        public bool ValidarDispositivo<TWindowsTool>() where TWindowsTool : IForm, new()
        {
            var _logger = new TWindowsTool();
            try
            {

                if (_class != null)
                {
                    // GetMethod matches public methods by name. An overloaded name raises
                    // AmbiguousMatchException, which the catch logs and rethrows.
                    var method = _class.GetMethod("ValidarDispositivo");

                    if (method != null)
                    {
                        // Exceptions raised inside the provider reach the catch wrapped in
                        // TargetInvocationException. ex.Message there is the wrapper's text, and
                        // the provider's own message is in the inner exception.
                        var response = method.Invoke(_instance, new object[] { });
                        _logger.RegisterLogFile(string.Format("(Validar Dispositivo {0})=> Ejecucion Correcta", _providerName), LogControl.LogTypeMessages.Info);
                        // Example: a result of 1 or "1" gives true, while 0 or 2 gives false. Null
                        // converts to 0 and gives false, and a non-numeric string throws
                        // FormatException into the catch.
                        return Convert.ToInt32(response) == DISPOSITIVO_CONECTADO;
                    }
                }

                // A missing class or method returns false with no log entry, so the result alone
                // cannot tell it from a disconnected device.
                return false;
            }
            catch (Exception ex)
            {
                _logger.RegisterLogFile(
                    $"(Excepcion al validar Dispositivo {_providerName})=>  {ex} (Stack Trace)=> {ex.StackTrace}",
                    LogControl.LogTypeMessages.Error);

                // The constant becomes the exception message and the caught text becomes the
                // second argument. The original exception is kept as inner.
                throw new ActiveFendanexException(MensajesError.ERROR_VALIDANDO_DISPOSITIVO, ex.Message, ex);
            }
        }

        public bool[] ValidarConectividadDispositivos<TWindowsTool>() where TWindowsTool : IForm, new()
        {
            var _logger = new TWindowsTool();
            try
            {
                if (_class != null)
                {
                    var method = _class.GetMethod("Validar_Conectividad_Dispositivos");

                    if (method != null)
                    {
                        var response = method.Invoke(_instance, new object[] { });
                        _logger.RegisterLogFile(string.Format("(Validar Conectividad Dispositivos {0})=> Ejecucion Correcta", _providerName), LogControl.LogTypeMessages.Info);
                        // A null result yields four false values. The provider's array is passed
                        // on without a length check, and a result that is not bool[] throws
                        // InvalidCastException into the catch.
                        return response != null ? (bool[])response : new bool[4];
                    }
                }
                return new bool[4];
            }
            catch (Exception ex)
            {
                _logger.RegisterLogFile(
                    $"(Excepcion al validar Conectividad Dispositivos {_providerName})=>  {ex} (Stack Trace)=> {ex.StackTrace}",
                    LogControl.LogTypeMessages.Error);

                throw new ActiveFendanexException(MensajesError.ERROR_VALIDANDO_CONECTIVIDAD_DISPOSITIVOS, ex.Message, ex);
            }
        }

        public bool MostrarATDP<TWindowsTool>(string mensaje) where TWindowsTool : IForm, new()
        {
            var _logger = new TWindowsTool();
            try
            {
                if (_class != null)
                {
                    var method = _class.GetMethod("MostrarATDP");

                    if (method != null)
                    {
                        // mensaje is the sole argument, so the provider method must take exactly
                        // one parameter that accepts a string; otherwise reflection throws and the
                        // catch rethrows.
                        var response = method.Invoke(_instance, new object[] { mensaje });
                        _logger.RegisterLogFile(string.Format("(Mostrar ATDP {0})=> Ejecucion Correcta", _providerName), LogControl.LogTypeMessages.Info);
                        return response != null && (bool)response;
                    }
                }
                return false;
            }
            catch (Exception ex)
            {
                _logger.RegisterLogFile(
                    $"(Excepcion al mostrar ATDP {_providerName})=>  {ex} (Stack Trace)=> {ex.StackTrace}",
                    LogControl.LogTypeMessages.Error);

                throw new ActiveFendanexException(MensajesError.ERROR_VALIDANDO_CONECTIVIDAD_DISPOSITIVOS, ex.Message, ex);
            }
        }

        public string Template
        {
            get
            {
                // Copy, then clear: the value is handed out once, and a second read returns "0"
                // until a subclass stores a new one.
                string template = _Template;
                _Template = "";
                if (string.IsNullOrEmpty(template))
                {
                    return VACIO;
                }
                else
                {
                    return template;
                }
            }
        }

        public string Huella1 {
            get
            {
                // In ProveedorWpf, _Huella1 and _Huella2 are filled only by Enrolar.
                string value = _Huella1;
                _Huella1 = "";
                if (string.IsNullOrEmpty(value))
                {
                    return VACIO;
                }
                else
                {
                    return value;
                }
            } 
        }

        public string Huella2 { 
            get
            {
                string value = _Huella2;
                _Huella2 = "";
                if (string.IsNullOrEmpty(value))
                {
                    return VACIO;
                }
                else
                {
                    return value;
                }
            } 
        }

        public string BC2D
        {
            get
            {
                string bc2d = _BC2D;
                _BC2D = "";
                if (string.IsNullOrEmpty(bc2d))
                {
                    return VACIO;
                }
                else
                {
                    return bc2d;
                }
            }
        }

        public string FOTO
        {
            get
            {
                string foto = _FOTO;
                _FOTO = "";
                if (string.IsNullOrEmpty(foto))
                {
                    return VACIO;
                }
                else
                {
                    return foto;
                }
            }
        }

        public string FIRMA
        {
            get
            {
                string firma = _FIRMA;
                _FIRMA = "";
                if (string.IsNullOrEmpty(firma))
                {
                    return VACIO;
                }
                else
                {
                    return firma;
                }
            }
        }

        public string HASHDLL
        {
            get
            {
                // ProveedorWpf stores the SHA-1 text of the assembly that defines _class here.
                string hash = _HASHDLL;
                _HASHDLL = "";
                if (string.IsNullOrEmpty(hash))
                {
                    return VACIO;
                }
                else
                {
                    return hash;
                }
            }
        }

    }
}
