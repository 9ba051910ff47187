using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Drawing.Imaging;
using System.Threading;
using System.Runtime.InteropServices;
using System.Timers;
using Iddk2000DotNet;
using System.IO;


namespace Calrilix.Iris
{
    /// <summary>
    /// cargar el tipo de dispositivo
    /// </summary>
    public class CalrilixIrisDuo : IDisposable
    {
        private List<string> _DeviceList;
        private static Iddk2000APIs _Device;
        private IddkConfig _Config;
        private IddkDeviceInfo _Devinfo;
        private IddkDeviceConfig _DevConfig;
        private byte _UsableArea;
        private byte _totalScore;
        private System.Timers.Timer timerout;
        private static List<String> ExpecProc;
        
        public string SerialDevice { get { return _Devinfo.SerialNumber; } }
        /// <summary>
        /// Get the SDK version string
        /// </summary>
        private string SDKVersion
        {
            get
            {
                ///////////////////////////////
                //Getting the SDK Version Number
                ///////////////////////////////
                uint uiVersion = Iddk2000APIs.GetSdkVersion();
                // Version is packed into one uint: top byte major, next byte minor, low 16 bits
                // build. For example 0x0203000A formats as 2.3.10.
                return string.Format("IDDK 2000 version: {0:D}.{1:D}.{2:D}", (uiVersion & 0xFF000000) >> 24, (uiVersion & 0x00FF0000) >> 16, uiVersion & 0x0000FFFF);
            }
        }

        /// <summary>
        /// Get the description string from SDK
        /// </summary>
        private string sdkDescription
        {
            get
            {
                ///////////////////////////////
                //Getting the Description from SDK
                ///////////////////////////////
                string szDescription = "";
                Iddk2000APIs.GetSdkDescription(out szDescription);
                return szDescription;
            }
        }/// <summary>
        /// tiempo de espere de la captura del iris en el Scan
        /// </summary>
        public int TimeOut {
            get { return _TimeOut; }
            // Setter takes seconds and stores milliseconds, so the getter returns a value 1000
            // times what was set. Setting 10 reads back 10000.
            set { _TimeOut = value * 1000; } }

        ////Settings for the Camera CMos12
        private IddkCommStd _ComMethod = IddkCommStd.IDDK_USB_COMM;
        private IddkProductId _idProduct = IddkProductId.IDDK_PID_CMOS_12M;
        private IddkCaptureMode _CaptureMode = IddkCaptureMode.IDDK_CM_NORMAL;
        private IddkCaptureOperationMode _operationMode = IddkCaptureOperationMode.COM_DEDUPLICATION;
        private IddkQualityMode _quality = IddkQualityMode.AUTO_MODE;
        private IddkEyeSubtype _Subtype = IddkEyeSubtype.EYE_BOTH;
        private IddkIsoRevision _ISO = IddkIsoRevision.IDDK_ISO_2011_REVISION;
        private IddkImageFormat _ImageFormat = IddkImageFormat.IDDK_FORMAT_BMP;
        private IddkEncryptionMode _EncryptionMode = IddkEncryptionMode.IDDK_ENCRYPTION_DISABLE;
        private IddkLedId _Indicatorled = IddkLedId.IDDK_LED_ID_NORMAL;
        private IddkSleepCode _CodeSleep = IddkSleepCode.SLEEP_CODE_DEEP;
        private IddkSystemRole _Role = IddkSystemRole.IDDK_IS_ENROLLING;
        /// <summary>
        /// Delegate kept in a field so the SDK callback target stays referenced for as long as this
        /// object lives while native code may still invoke it.
        /// </summary>
        private IDDKCAPTUREPROC capture = new IDDKCAPTUREPROC(CaptureProc);
        private DEVICE _CurrentDevice = null;
        private int _TimeOut = 10000;
        /// <summary>
        /// constructor de la clase calrilix duo
        /// </summary>
        /// <param name="totalscore">calidad global en la imagen</param>
        /// <param name="usableArea">calidad del iris en la imagen</param>
        public CalrilixIrisDuo(int totalscore, int usableArea)
        {
            // Thresholds are truncated to a byte, so values above 255 wrap. For example 300
            // becomes 44.
            _totalScore =(byte) totalscore;
            _UsableArea =(byte) usableArea;
            timerout = new System.Timers.Timer();
            timerout.Elapsed += new ElapsedEventHandler(timerout_Elapsed);
            // ExpecProc is static, so every instance shares and replaces the same error list.
            reset();
        }
        /// <summary>
        /// limpiar la lista de excepciones
        /// </summary>
        private void reset() {
            ExpecProc = new List<string>();
        }
        /// <summary>
        /// aborta la captura de la imagen
        /// </summary>
        public void abort()
        {
            if (_Device != null)
            {
                _Device.StopCapture();
                _Device.DeinitCamera();
            }
        }
        /// <summary>
        /// Propiedad interna para la indicación de enrolamiento o verificación
        /// </summary>
        static bool enrollorVerify = false;
        /// <summary>
        /// Shared across instances: set by the capture callback or by a failed quality or compare
        /// step, and waited on by the public capture methods.
        /// </summary>
        static ManualResetEvent rst = new ManualResetEvent(false);
        /// <summary>
        /// variable para indicar la captura del iris terminada
        /// </summary>
        /// <param name="param"></param>
        /// <param name="images"></param>
        /// <param name="captureStatus"></param>
        /// <param name="captureError"></param>
        static int i = 0;
        static IddkDataBuffer _LastTemplate = new IddkDataBuffer();
        /// <summary>
        /// Runs on an SDK thread. Intermediate statuses return without signalling, so the waiting
        /// caller is released only on FINISHED, ABORTED or an error.
        /// </summary>
        private static void CaptureProc(Object param, List<IddkImage> images, IddkCaptureStatus captureStatus, IddkResult captureError)
        {
            // Any reported error is logged and releases the caller waiting on rst.
            if (captureError !=  IddkResult.IDDKE_ERROR_SUCCESS) {
                ExpecProc.Add(ProcesarExcepcion(captureError));
                rst.Set();
                return;
            }
            // Placeholder code used only to build the abort message text.
            IddkResult captureAborted = IddkResult.IDDKE_ERROR_BASIC_UNDEFINED;
            switch (captureStatus)
            {
                case IddkCaptureStatus.IDDK_CP_STATUS_TOUCH_SENSOR_IS_ON:
                    return;
                case IddkCaptureStatus.IDDK_CP_STATUS_CALIBRATING:
                    return;
                case IddkCaptureStatus.IDDK_CP_STATUS_FINISHED:
                    Console.WriteLine("Captura Completa");
                    if (captureError != IddkResult.IDDKE_ERROR_SUCCESS) ExpecProc.Add(ProcesarExcepcion(captureError));
                    rst.Set();
                    //the main thread continue processing
                    break;
                case IddkCaptureStatus.IDDK_CP_STATUS_ABORTED:
                    //Display status
                    ExpecProc.Add("Captura Abortada"+ProcesarExcepcion(captureAborted));
                    rst.Set();
                    //the main thread continue processing
                    break;
                default:
                    return;
            }
        }
        /// <summary>
        /// Evento generado por el temporizador para indicar que ya se llego al tiempo máximo de captura
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void timerout_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Timer callback runs on a thread-pool thread and stops the device while a capture is
            // in progress, which then reports ABORTED; it does not set rst itself.
            _Device.StopCapture();
            _Device.DeinitCamera();
            ExpecProc.Add("Tiempo Expirado");
            timerout.Stop();
        }
        /// <summary>
        /// indica si la calidad obtenida en la captura de iris es satisfactoria
        /// </summary>
        /// <param name="quality"></param>
        /// <returns></returns>
        private bool qualityOK(out List<float> quality)
        {
            quality = new List<float>();
            List<IddkIrisQuality> outQualityRight = new List<IddkIrisQuality>();
            IddkResult result = _Device.GetResultQuality(outQualityRight);
            if (result == IddkResult.IDDKE_ERROR_SUCCESS ||
                result == IddkResult.IDDKW_WARNING_SESSION_DONE ||
                result == IddkResult.IDDKE_ERROR_QUALITY_WARNING)
            {
                foreach (IddkIrisQuality item in outQualityRight)
                {
                    quality.Add(item.UsableArea);
                    Console.WriteLine(item.TotalScore + " " + item.UsableArea);
                    // Each eye must exceed both thresholds; a value equal to the threshold fails.
                    if (item.UsableArea <= _UsableArea || item.TotalScore <= _totalScore)
                    {
                        // An all-zero score reported with a warning result is tolerated, since a
                        // single-eye capture can report an empty entry for the other eye.
                        if (item.UsableArea == 0 && item.TotalScore == 0 && (result == IddkResult.IDDKE_ERROR_QUALITY_WARNING || result == IddkResult.IDDKW_WARNING_SESSION_DONE))
                        {
                        }
                        else
                        {
                            Console.WriteLine("no sirve la captura");
                            ExpecProc.Add("La calidad de la imagen es muy baja");
                            // Setting the event here has no waiter in the current flow because it
                            // runs after WaitOne has already returned.
                            rst.Set();
                            return false;
                        }
                    }
                }
            }
            else
            {
                ExpecProc.Add("No se pudo obtener la calidad de la imagen" + ProcesarExcepcion(result));
                return false;
            }
            // Also true when the quality list is empty.
            return true;
        }
        /// <summary>
        /// retorna el template de la captura del iris, evaluando la calidad y la verificación
        /// </summary>
        /// <param name="Match"></param>
        /// <param name="quality"></param>
        /// <returns></returns>
        private byte[] GetTemplate(out bool Match, out List<float> quality)
        {
            Match = false;
            quality = new List<float>();
            IddkResult result = IddkResult.IDDKE_ERROR_BASIC_UNDEFINED;
            //Get Quality for Debug
            if (qualityOK(out quality))
            {
                IddkDataBuffer outTemplate = new IddkDataBuffer();
                result = _Device.GetResultTemplate(outTemplate);
                if (result != IddkResult.IDDKE_ERROR_SUCCESS &&
                        result != IddkResult.IDDKW_WARNING_SESSION_DONE &&
                        result != IddkResult.IDDKE_ERROR_QUALITY_WARNING)
                {
                    ExpecProc.Add( "No se pudo obtener un template "+ProcesarExcepcion(result));
                    return null;
                }
                else
                {
                    // Only verification compares; enrolment returns the template without touching
                    // Match.
                    if (!enrollorVerify)
                    {
                        float dis = 0;
                        result = _Device.Compare11WithTemplate(_LastTemplate, out   dis);
                        if (result != IddkResult.IDDKE_ERROR_SUCCESS)
                        {
                            ExpecProc.Add("No se pudo realizar la verificación " + ProcesarExcepcion(result));
                            rst.Set();
                            return null;
                        }
                        // A distance below 0.5 counts as a match; 0.5 itself does not.
                        if (dis < 0.5)
                        {
                            Match = true;
                        }
                        else {
                            Match = false;
                        }

                        
                    }
                    return outTemplate.Data;
                }
            }
            else return null;

        }
        /// <summary>
        /// retorna las imagenes de los dos iris obtenidos en convertidos en bmp
        /// </summary>
        /// <param name="quality">calidada de las imágenes</param>
        /// <returns></returns>
        private List<byte[]> getimageEnroll(out List<float> quality)
        {
            List<byte[]> imagenes = new List<byte[]>();
            quality = new List<float>();
            List<IddkImage> images = new List<IddkImage>();
            // The result code is not checked; on failure the list stays empty and an empty list is
            // returned.
            IddkResult result = _Device.GetResultImage(IddkImageKind.IDDK_IK_RAW_IMAGE, IddkImageFormat.IDDK_FORMAT_BMP, 0, images);
            foreach (IddkImage image in images)
            {
                if (image != null)
                {
                    Image bmp = CreateBitmap8bits(image.ImageData, image.ImageWidth, image.ImageHeight);
                    using (MemoryStream ms = new MemoryStream())
                    {
                        bmp.Save(ms, ImageFormat.Bmp);
                        imagenes.Add(ms.ToArray());
                    }
                }
                else
                {
                    // Keeps positions aligned with the SDK image list so index 0 and 1 still map
                    // to the same eyes.
                    imagenes.Add(null);
                }
            }
            return imagenes;
        }

        /// <summary>
        /// método para convertir el arreglo de bytes de una imag¡en en un arreglo de 8bits a un objeto Imagen (bitmap)
        /// </summary>
        /// <param name="pRawBuffer"></param>
        /// <param name="nWidth"></param>
        /// <param name="nHeight"></param>
        /// <returns></returns>
        private static Image CreateBitmap8bits(byte[] pRawBuffer, int nWidth, int nHeight)
        {
            if (pRawBuffer == null || pRawBuffer.Length == 0)
                return null;

            // The caller owns the Bitmap returned here and must dispose it.
            Bitmap bmp = new Bitmap(nWidth, nHeight, PixelFormat.Format8bppIndexed);
            ColorPalette pal = bmp.Palette;
            // 8bpp indexed bitmaps need an explicit palette; this maps index i to gray level i so
            // raw intensities display as grayscale.
            for (int i = 0; i <= 255; i++)
            {
                pal.Entries[i] = Color.FromArgb(i, i, i);
            }
            bmp.Palette = pal;
            BitmapData bmpdata = bmp.LockBits(new Rectangle(0, 0, bmp.Width, bmp.Height),
                                            ImageLockMode.WriteOnly, bmp.PixelFormat);
            // Copies contiguously, assuming stride equals width; widths not divisible by 4 would
            // have padded rows and shift pixels.
            Marshal.Copy(pRawBuffer, 0, bmpdata.Scan0, pRawBuffer.Length);
            bmp.UnlockBits(bmpdata);

            return bmp;
        }
        /// <summary>
        /// Preparar el equipo para la captura de las imágenes del iris para luego forzar la excepción del evento
        /// </summary>
        /// <param name="EyeSubtype">el tipo de captura, ambos iris 3, solo el derecho 2 y solo el izquierdo 1</param>
        /// <param name="Exceptions">Lista de exceptiones retornada para conocer si algo falló</param>
        private void IniciarCaptura(int EyeSubtype,out List<String> Exceptions) {
            Exceptions = new List<string>() ;
            if (_Device != null)
            {
                // Clears any previous capture first; the exception list it returns is replaced on
                // the next line of flow.
                LimpiarCaptura(out Exceptions);
                IddkResult result = _Device.InitCamera(null, null);
                if (result != IddkResult.IDDKE_ERROR_SUCCESS) Exceptions.Add("No se pude inicializar la cámara "+ProcesarExcepcion(result));
                    // Capture is started even when InitCamera failed; both errors may be reported
                    // together.
                    result = _Device.StartCapture(_CaptureMode, 3, _quality, _operationMode, (IddkEyeSubtype)EyeSubtype, true, capture, null);
                if (result != IddkResult.IDDKE_ERROR_SUCCESS) Exceptions.Add("No se pude iniciar la captura " + ProcesarExcepcion(result));
            }
            else Exceptions.Add("No se encontró ningun dispositivo de captura de CalrilixIrisDuo Conectado.");            
        }
        /// <summary>
        /// limpiar una captura que ya fue realizada
        /// </summary>
        /// <param name="Exceptions"></param>
        private void LimpiarCaptura(out List<String> Exceptions) {
            Exceptions = new List<string>();
            if (_Device != null)
            {
                IddkResult result = IddkResult.IDDKE_ERROR_BASIC_UNDEFINED;
                _Device.StopCapture();
                result = _Device.ClearCapture(_Subtype);
                // ClearCapture failures are ignored.
                if (result != IddkResult.IDDKE_ERROR_SUCCESS) { }
            }
            else Exceptions.Add("No se encontró ningun dispositivo de captura de CalrilixIrisDuo Conectado."); 
        }
        /// <summary>
        /// escanear el equipo buscar el Calrilix
        /// </summary>
        /// <param name="Exceptions">Lista de exceptiones retornada para conocer si algo falló</param>
        /// <returns></returns>
        public List<DEVICE> ObtenerDispositivos(out List<String> Exceptions)
        {
            Exceptions = new List<string>();
            List<DEVICE> Dispositivos = new List<DEVICE>();           
            List<string> szDevices = new List<string>();
            // Even on a non-success result, any names already filled in are still returned.
            IddkResult result = Iddk2000APIs.ScanDevices(szDevices);

            if (result != IddkResult.IDDKE_ERROR_SUCCESS)
            {
                Exceptions.Add("No se encotraron dispositivos conectados "+ProcesarExcepcion(result));
            }

            foreach (String item in szDevices)
            {
	            Dispositivos.Add(new DEVICE(item));
            }
            return Dispositivos;
        }
        /// <summary>
        /// cargar el escaner (solo hace la carga interna de un CalrilixIrisDuo
        /// </summary>
        /// <param name="Exceptions">Lista de exceptiones retornada para conocer si algo falló</param>
        /// <returns></returns>
        public bool GetScaner(out List<String> Exceptions) {
            List<DEVICE> dispositivos = ObtenerDispositivos(out  Exceptions);
            if (dispositivos.Count > 0)
            {                
                return true;
            }
            Exceptions.Add("No se encontro ningun dispositivo CalrilixIrisDuo conectado");
            return false;
         }
        /// <summary>
        /// retornar el primer equipo eencontrado como calrilixirisduo
        /// </summary>
        /// <param name="Exceptions">Lista de exceptiones retornada para conocer si algo falló</param>
        /// <returns></returns>
        private DEVICE GetFirstDevice(out List<String> Exceptions) {
            DEVICE dev = null;
            List<DEVICE> dispositivos = ObtenerDispositivos(out  Exceptions);
            if (dispositivos.Count > 0)
            {
                dev = dispositivos[0];
            }
            else {
                Exceptions.Add("No se encontro ningun dispositivo CalrilixIrisDuo conectado");
            }
            return dev;
        }
        /// <summary>
        /// convierte los códigos de estatus en un mensaje
        /// </summary>
        /// <param name="Result"></param>
        /// <returns></returns>
        private static string ProcesarExcepcion(IddkResult Result)
        {
            string szResult = "";
            // Only zero gets a Spanish text; every other code falls back to its enum name.
            switch ((uint)Result)
            {
                case 0:
                    szResult = "Operación Exitosa";
                    break;

              default:
                    szResult = Result.ToString();
                    break;

            }
            return szResult;
        }
        /// <summary>
        /// inciar el equipo y poner todo en estatus de espera para poder hacer el GET de los iris
        /// </summary>
        /// <param name="Exceptions">Lista de exceptiones retornada para conocer si algo falló</param>
        public void init(out List<String> Exceptions)
        {
            Exceptions = new List<string>();
            reset();
            timerout.Interval = _TimeOut;
            timerout.Enabled = true;
            // Enabled then Stop leaves the timer armed with the new interval but not running; it
            // starts only after the device opens.
            timerout.Stop();
            // Replaces the list created above, so errors from scanning become the method's output.
            _CurrentDevice = GetFirstDevice(out Exceptions);
            if (_CurrentDevice != null)
            {
                _quality = IddkQualityMode.AUTO_MODE;
                _Subtype = IddkEyeSubtype.EYE_BOTH;
                IddkResult result = IddkResult.IDDKE_ERROR_BASIC_UNDEFINED;
                _DeviceList = new List<string>(); //Stores the list of viable scanners
                // _Device is static, so a second instance's init replaces the device used by the
                // first.
                _Device = new Iddk2000APIs(); //Iddc class object
                _Devinfo = new IddkDeviceInfo(); //Class of device information
                _Config = new IddkConfig();
                _DevConfig = new IddkDeviceConfig(); //We declare an object of device configuration
                // Closing before opening tolerates a device left open earlier; the return value is
                // ignored.
                result = _Device.CloseDevice();
                result = _Device.OpenDevice(_CurrentDevice.Name);
                // A second close and open attempt handles a handle the SDK still reports as
                // initialised.
                if (result == IddkResult.IDDKE_ERROR_INIT_ALREADY_DONE)
                {
                    result = _Device.CloseDevice();
                    result = _Device.OpenDevice(_CurrentDevice.Name);
                }
                if (result != IddkResult.IDDKE_ERROR_SUCCESS) {
                    Exceptions.Add("No se pudo abrir el dispositivo "+ProcesarExcepcion(result));
                    // On open failure a recovery is attempted with a user format code, and its
                    // result is ignored.
                    result = _Device.Recovery(IddkRecoveryCode.RECOVERY_FORMAT_USER);
                }
                else
                {
                    // These settings are only stored in _DevConfig; no call in this class applies
                    // them to the device.
                    _DevConfig.EncryptionMode = _EncryptionMode;
                    _DevConfig.EnableDeduplication = true;
                    _DevConfig.EnableStream = true;
                    _DevConfig.StreamFormat = _ImageFormat;
                    // Timeout starts at open time, not at capture start, so waiting between init
                    // and capture uses up the budget.
                    timerout.Start();
                }
            }
            else Exceptions.Add("No se encontró ningun dispositivo de captura de CalrilixIrisDuo Conectado.");
        }

        /// <summary>
        /// limpiar, cancelar y cerrar el equipo 
        /// </summary>
        /// <param name="Exceptions">Lista de exceptiones retornada para conocer si algo falló</param>
        public void DetenerCaptura(out List<String> Exceptions)
        {
            Exceptions = new List<string>();
            if (_Device != null)
            {
                IddkResult result = IddkResult.IDDKE_ERROR_BASIC_UNDEFINED;
                timerout.Stop();
                _Device.StopCapture();
                result = _Device.DeinitCamera();
                // A KEY_NOT_AUTHORIZED result from DeinitCamera is not reported as an error.
                if (result != IddkResult.IDDKE_ERROR_SUCCESS && result != IddkResult.IDDKE_ERROR_KEY_NOT_AUTHORIZED )
                {
                    Exceptions.Add("No se pudo detener la cámara "+ProcesarExcepcion(result));
                }
                result = _Device.CloseDevice();
                if (result != IddkResult.IDDKE_ERROR_SUCCESS) {
                    Exceptions.Add("No se pudo cerrar el dispositivo " + ProcesarExcepcion(result));
                }
            }
            else Exceptions.Add("No se encontró ningun dispositivo de captura de CalrilixIrisDuo Conectado.");  
        }
        /// <summary>
        /// Obtener los Templates para usar en el acatch del Enroll
        /// </summary>
        /// <param name="EyeSubtype"></param>
        /// <param name="Exceptions"></param>
        /// <returns></returns>
        public List<byte[]> GetenrollTemplate(int EyeSubtype, out List<String> Exceptions, out List<Byte[]> bmp, out List<float> quality)
        {
            quality = null;
            Exceptions = null;
            bmp = null;
            List<byte[]> Templates = new List<byte[]>();
            // Must be reset before starting capture, or a leftover signal would make WaitOne
            // return at once.
            rst.Reset();//es el evento que indica al cliente finalizar la captura
            reset();
            enrollorVerify = true;
            _Subtype = (IddkEyeSubtype)EyeSubtype;
            IniciarCaptura(EyeSubtype, out Exceptions);
            if (Exceptions.Count == 0)
            {
                //Espero hasta que se genere el evento de culmación de captura o de Abortado de captura
                rst.WaitOne();
                timerout.Stop();
                bmp = getimageEnroll(out quality);
            }
            // Errors of this capture: an abort, a timeout or an error of the callback.
            Exceptions.AddRange(ExpecProc);
            // Always an empty list; the images are delivered through bmp.
            return Templates;
        }
        /// <summary>
        /// Si vas a hacer una verificación aqui es el método
        /// </summary>
        /// <param name="EyeSubtype"></param>
        /// <param name="Template"></param>
        /// <param name="Exceptions"></param>
        /// <param name="quality"></param>
        /// <returns></returns>
        public bool Verification(int EyeSubtype, byte[] Template, out List<String> Exceptions, out List<float> quality)
        {
            rst.Reset();//es el evento que indica al cliente finalizar la captura
            reset();
            quality = new List<float>();
            enrollorVerify = false;
            bool match = false;
            // Stored in a static field read by GetTemplate after the callback finishes.
            _LastTemplate = new IddkDataBuffer();
            _LastTemplate.Data = Template;
            _Subtype = (IddkEyeSubtype)EyeSubtype;
            IniciarCaptura(EyeSubtype, out Exceptions);
            if (Exceptions.Count == 0)
            {
                //Espero hasta que se genere el evento de culmación de captura o de Abortado de captura
                rst.WaitOne();
                timerout.Stop();
                GetTemplate(out match, out quality);
                
            }
            // Shared callback and quality errors of this capture are always appended.
            Exceptions.AddRange(ExpecProc);
            return match;
        }

        #region IDisposable Members
        /// <summary>
        /// implementación de la interfaz "IDisposable"
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        private bool disposed = false;
        #endregion
        /// <summary>
        /// evento de limpieza "destructor
        /// </summary>
        ~CalrilixIrisDuo()
        {
            Dispose(false);
        }
        /// <summary>
        /// Releases nothing; the device is closed only through DetenerCaptura.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposed)
                return;
            if (disposing)
            { }
            disposed = true;
        }
    }
}
