/*
 * Wraps a fingerprint scanner SDK so that callers can capture templates and images, combine
 * several captures into one template, and compare two templates. init() must run first: it starts
 * the SDK, picks the first scanner, hooks the capture callback and starts the timeout timer.
 * GetenrollTemplate blocks on the ManualResetEvent mr until the capture callback, the timeout,
 * abort() or BeginInvoke signals it. GetenrollTemplateEx polls the scanner in a loop instead of
 * waiting on the callback. Errors are returned as lists of message strings rather than thrown, and
 * Uinit releases the SDK.
 */
using System.ComponentModel;
using Torvinix;
using System;
using System.Collections.Generic;
using System.IO;
using System.Timers;
using System.Drawing;
using System.Threading;



namespace Calrilix.FingerReader
{
     /// <summary>
     /// Chooses how the image is returned: BMP is read back from tmp.bmp, while WSQ is written to
     /// tmp.wsq from the same capture buffer after the BMP has been saved.
     /// </summary>
     public enum ImageFormatTorvinix
     {
         BMP = 1,
         WSQ = 2
     }
     /// <summary>
     /// Only GetTemplate is acted on in the capture callback; _CurrentOperation is not assigned
     /// anywhere in this class, so it keeps its default, GetTemplate (0).
     /// </summary>
     public enum Operation
     {
         GetTemplate = 0,
         GetTemplateEx = 1,
         Indentify = 2,
         Verify = 3
     }
    public class ReaderTorvinix :  ISynchronizeInvoke, IDisposable
    {
        /// <summary>
        /// Size of every template buffer in bytes; the same limit is given to the scanner via
        /// TemplateSize and ExtractEx.
        /// </summary>
        private const int MAX_TEMPLATE_SIZE = 1024;
        private const int MAX_IMAGE_WIDTH = 640;
        private const int MAX_IMAGE_HEIGTH = 640;


        /// <summary>
        /// Milliseconds; the same value sets the timer interval, the scanner timeout and the wait
        /// in GetenrollTemplate.
        /// </summary>
        private int _TimeOut = 10000;

        private Operation _CurrentOperation;
        /// <summary>
        /// Messages raised from the capture callback and BeginInvoke, copied out by
        /// GetenrollTemplate; the list is created in init(), so init() must run before a capture.
        /// </summary>
        private List<string> CaptureExceptions;
        // PEDIMOS MEMORIA PARA GUARDAR IMÁGENES 
        private byte[] _imgdata;

        /// <summary>
        /// Template returned by both capture methods; the callback fills it in place, and
        /// BeginInvoke sets it to null.
        /// </summary>
        private byte[] _Template;
        UFScanner _Scanner;
        UFScannerManager ScannerManager;
        int nScannerNumber;
        private int _Quality = 20;
        /// <summary>
        /// The setter takes seconds and the getter returns milliseconds: TimeOut = 15 stores 15000.
        /// A new value reaches the timer and the scanner only at the next init().
        /// </summary>
        public int TimeOut {
            set {
                _TimeOut = value * 1000;
            }
            get {
                return _TimeOut;
            }
        }
        // Huella
        byte[][] _EnrollTemplate_input;
        /// <summary>
        /// Number of accepted templates in GetenrollTemplateEx; only init() resets it to 0, so the
        /// loop continues from the current count.
        /// </summary>
        int _extract_num;
        int[] _EnrollTemplateSize_input;

        /// <summary>
        /// Output of SelectTemplateEx; init() sizes it to _output_num, which is 1.
        /// </summary>
        byte[][] _EnrollTemplate_output;
        int[] _EnrollTemplateSize_output;
        int _output_num;

        /// <summary>
        /// While false, the capture callback waits for a frame with no finger before it extracts,
        /// so a finger left on the sensor is not captured again.
        /// </summary>
        private bool _try_extract = false;

        /// <summary>
        /// Makes the remove-finger message print once per wait rather than on every frame.
        /// </summary>
        private bool _bFingerCheck = false;

        /// <summary>
        /// Temporary image files in the working directory; they are deleted before each capture and
        /// after they are read.
        /// </summary>
        string temporalpath = Environment.CurrentDirectory +"\\tmp.wsq";
        string temporalpath2 = Environment.CurrentDirectory + "\\tmp.bmp";
        private ImageFormatTorvinix _imgFormat = ImageFormatTorvinix.BMP;
      
        /// <summary>
        /// Template type given to both the scanner and the matcher, so captured templates can be
        /// compared by Verification.
        /// </summary>
        private int mtype = 2003;
        /// <summary>
        /// Signalled by the capture callback, abort(), the timeout handler and BeginInvoke;
        /// GetenrollTemplate resets it and then waits on it.
        /// </summary>
        ManualResetEvent mr = new ManualResetEvent(false);

        int _SecurityLevel = 3;
        /// <summary>
        /// Starts at 3; GetenrollTemplateEx overwrites it with nimages, and the next init() then
        /// allocates that many input slots.
        /// </summary>
        int MAX_TEMPLATE_INPUT_NUM = 3;
        /// <summary>
        /// Set by the timeout handler to end the GetenrollTemplateEx loop; init() clears it.
        /// </summary>
        private bool _timeFinished = false;

        System.Timers.Timer timerout ;
        /// <summary>
        /// Non-empty only after a timeout; capture and match errors then get this message appended.
        /// </summary>
        string TimeOutCumplied = "";
        #region Open
        /// <summary>
        /// The manager is built with this object as its ISynchronizeInvoke. The timer has no
        /// interval until init() sets one.
        /// </summary>
        public ReaderTorvinix()
	    {
            ScannerManager = new UFScannerManager(this);
            ScannerManager.ScannerEvent +=new UFS_SCANNER_PROC(ScannerManager_ScannerEvent);
	    
	    
            timerout = new System.Timers.Timer();
            timerout.Elapsed += new System.Timers.ElapsedEventHandler(timerout_Elapsed);
	    }
        private void ScannerManager_ScannerEvent(object sender, UFScannerManagerScannerEventArgs e)
        {
            if (e.SensorOn)
            {
            }
            else
            {
            }
        }

        /// <summary>
        /// Exceptions comes back empty only when the SDK started and a scanner was found; each
        /// failure path adds its message and returns early.
        /// </summary>
        public void init(out List<string> Exceptions, Operation operation)
        {
            CaptureExceptions = new List<string>();
            TimeOutCumplied = "";
            Exceptions = new List<string>();
            // TimeOut stores milliseconds, so TimeOut = 10 gives an interval of 10000 ms; unset, it
            // is 10 seconds. Enabling and then stopping resets the timer; it is started again only
            // once a scanner is found.
            this.timerout.Interval = this._TimeOut;
            this.timerout.Enabled = true;
            this.timerout.Stop();

            _timeFinished = false;
            // Security level and minimum quality are reset on every call, so changes to them do
            // not survive a re-init.
            _SecurityLevel = 3;
            _Quality = 40;
            _extract_num = 0;
            _output_num = 1;


            UFS_STATUS status;   
            _imgdata = new byte[0];
            _Template = new byte[MAX_TEMPLATE_SIZE];

            _EnrollTemplate_input = new byte[MAX_TEMPLATE_INPUT_NUM][];
            _EnrollTemplateSize_input = new int[MAX_TEMPLATE_INPUT_NUM];

          
            for (int i = 0; i < MAX_TEMPLATE_INPUT_NUM; i++)
            {
                _EnrollTemplate_input[i] = new byte[MAX_TEMPLATE_SIZE];
                _EnrollTemplateSize_input[i] = 0;
            }

          

            _EnrollTemplate_output = new byte[_output_num][];
            _EnrollTemplateSize_output = new int[_output_num];

            for (int i = 0; i < _output_num; i++)
            {
                _EnrollTemplate_output[i] = new byte[MAX_TEMPLATE_SIZE];
                _EnrollTemplateSize_output[i] = 0;
            }
         
            string error_msg = "";

          
            // When the SDK is already initialized, Update refreshes the scanner list instead; an
            // exception from Update ends init() with its text.
            status = ScannerManager.Init();
            
            if(status == UFS_STATUS.ERR_SCANAPI_ALREADY_INITIALIZED)
            {
                try
                {
                    status = ScannerManager.Update();
                }
                catch (Exception ex )
                {
                    Exceptions.Add(ex.ToString());
                    return;
                }
            }
            // Any status other than OK ends init() with the SDK's error text, before a scanner is
            // chosen or the timer started.
            if (status == UFS_STATUS.OK)
            {
            }
            else
            {
                UFScanner.GetErrorString(status, out error_msg);
                Exceptions.Add(error_msg);
                return;
            }

            nScannerNumber = ScannerManager.Scanners.Count;
            _Scanner = getFirstScaner();

            if (_Scanner != null)
            {
                _Scanner.DetectFake = 4;
                _Scanner.CaptureEvent += _Scaner_CaptureEvent;
                setparameters(ref _Scanner);
                // The timeout counts from here, not from the start of a capture.
                timerout.Start();
            }
            else
            {
                Exceptions.Add("No se encontró ningun dispositivo de captura de huella Conectado");
            }
        }

        /// <summary>
        /// Runs on a timer thread, or directly from GetenrollTemplate with null arguments. It
        /// aborts capture, records the message and calls abort(), which sets mr so a waiting caller
        /// resumes.
        /// </summary>
        private void timerout_Elapsed(object sender, ElapsedEventArgs e)
        {
            _timeFinished = true;
            if (_Scanner != null) { _Scanner.AbortCapturing(); }
            TimeOutCumplied = "Tiempo de espera agotado para capturar la Huella.";
            this.timerout.Stop();
            this.abort();
        }

        /// <summary>
        /// Works in two phases. Until _try_extract is true, it only waits for a frame without a
        /// finger. The next frame with a finger is extracted when the operation is GetTemplate. It
        /// returns 0 only after that handling and 1 otherwise.
        /// </summary>
        private int _Scaner_CaptureEvent(object sender, UFScannerCaptureEventArgs e)
        {
            int template_size = 0;
            int qvalue = 0; 

            byte[] pTemplate = new byte[MAX_TEMPLATE_SIZE];
            UFS_STATUS status = UFS_STATUS.ERR_CAPTURE;

            if (!_try_extract)
            {
                if (!e.FingerOn)
                {
                    _try_extract = true;
                    _bFingerCheck = false;
                }
                else
                {
                    if (!_bFingerCheck)
                    {
                        Console.WriteLine("Remove your fingerprint from scanner\r\n");
                        _bFingerCheck = true;
                    }
                }

                return 1;
            }

            if (e.FingerOn && _try_extract)
            {
                // Other operations fall through to return 1 without setting mr.
                if (_CurrentOperation == Operation.GetTemplate)
                {

                    string error_msg = "";
                    // Extracts straight into _Template, which is what GetenrollTemplate returns.
                    status = _Scanner.ExtractEx(MAX_TEMPLATE_SIZE, _Template, out template_size, out qvalue);

                    // The image is saved once the template is extracted; either failure is reported.
                    if (status == UFS_STATUS.OK)
                    {
                        status = _Scanner.SaveCaptureImageBufferToBMP(temporalpath2);
                    }


                    // An extraction or BMP-save failure is recorded here; mr is still set below,
                    // so the caller does not wait out the timeout.
                    if (status != UFS_STATUS.OK)
                    {
                        UFScanner.GetErrorString(status, out error_msg);
                        CaptureExceptions.Add(error_msg);
                    }
                    else
                    {
                        try
                        {
                            if (this._imgFormat == ImageFormatTorvinix.BMP)
                            {

                                if (File.Exists(temporalpath2))
                                {
                                    _imgdata = File.ReadAllBytes(temporalpath2);
                                }

                                // Deleting after reading stops a later capture from reading this
                                // image; File.Delete does not throw when the file is missing.
                                File.Delete(temporalpath2);
                            }
                            else
                            {
                                // In this branch tmp.bmp stays on disk until the next
                                // GetenrollTemplate deletes it at the start.
                                status = _Scanner.SaveCaptureImageBufferToWSQ(temporalpath, 4);

                                if (status != UFS_STATUS.OK)
                                {
                                    UFScanner.GetErrorString(status, out error_msg);
                                    CaptureExceptions.Add(error_msg);
                                }
                                else
                                {
                                    if (File.Exists(temporalpath))
                                    {
                                        _imgdata = File.ReadAllBytes(temporalpath);
                                    }

                                    File.Delete(temporalpath);
                                }
                            }
                        }
                        catch (Exception)
                        {
                            CaptureExceptions.Add("no se pudo obtener la imagen en el formato " + this._imgFormat.ToString());
                        }

                    }
                 
                    
                   // Releases GetenrollTemplate's wait whatever the outcome above.
                   mr.Set();
                   return 0;
                 
                } 
                return 1;
            }

            return 1;
        }

        /// <summary>
        /// Reports whether at least one scanner is present now; it does not change _Scanner. With a
        /// null scanner list it returns false without calling Init.
        /// </summary>
        public bool getScaner() {
            if(ScannerManager.Scanners != null)
            {
                UFS_STATUS status = ScannerManager.Init();
                // Initialized before: the list is refreshed, as init() does, so it holds the readers there are now.
                if (status == UFS_STATUS.ERR_SCANAPI_ALREADY_INITIALIZED) ScannerManager.Update();
                if (ScannerManager.Scanners.Count > 0 )
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Null when there are no scanners; init() treats null as no device connected.
        /// </summary>
        private UFScanner getFirstScaner()
        {
            UFScanner Scanner = null;
            if (ScannerManager.Scanners != null)
            {
                if (ScannerManager.Scanners.Count > 0)
                {
                    Scanner = ScannerManager.Scanners[0];
                }
            }

            return Scanner;
        }

        /// <summary>
        /// Stops a running capture and releases any waiter; without a scanner it does nothing.
        /// </summary>
        public void abort()
        {
            if (_Scanner != null)
            {
                if (_Scanner.IsCapturing)
                {
                    _Scanner.AbortCapturing();
                }
                mr.Set();
            }
        }
        #endregion

        /// <summary>
        /// The full array lengths are passed as template sizes. A null template throws at .Length
        /// before the matcher runs. match stays false when Verify fails.
        /// </summary>
        public bool Verification(byte[] Template1, byte[] Template2, out List<string> Exceptions)
        {
            Exceptions = new List<string>();
            bool match = false;
            string error_msg = "";

            int template_size1 = Template1.Length;
            int template_size2 = Template2.Length;

            UFM_STATUS status = UFM_STATUS.ERR_INVALID_PARAM;
            UFMatcher mat = new UFMatcher();
            mat.SecurityLevel = this._SecurityLevel;
            mat.nTemplateType = mtype;
           
            // The matcher uses template type mtype and the security level from init(), which is 3.
            status = mat.Verify(Template1, template_size1, Template2, template_size2, out match);
            if (status != UFM_STATUS.OK)
            {
                error_msg = "";
                UFMatcher.GetErrorString(status, out error_msg);
                Exceptions.Add(error_msg);
                if (TimeOutCumplied != "") { Exceptions.Add(TimeOutCumplied); }
            }
            return match;
        }

        /// <summary>
        /// DetectCore is enabled on every scanner picked by init().
        /// </summary>
        private void setparameters(ref UFScanner Scanner )
        {
            // Scanner.Timeout receives the millisecond value.
            Scanner.Timeout = _TimeOut;
            Scanner.TemplateSize = MAX_TEMPLATE_SIZE;
            Scanner.DetectCore = true;
        }

        /// <summary>
        /// Returns the 1024-byte _Template without a size; bytes after the template stay zero, and
        /// the result is null if BeginInvoke ran. quality is always -1. With no scanner, the result
        /// is an empty buffer plus a no-device message.
        /// </summary>
        public byte[] GetenrollTemplate(out List<string> Exceptions, out byte[] imgdata,out float quality, ImageFormatTorvinix imgFormat)
        {
            
            _imgFormat = imgFormat;
            File.Delete(temporalpath);
            File.Delete(temporalpath2);
            Exceptions = new List<string>();
            imgdata = null;
            _Template = new byte[MAX_TEMPLATE_SIZE];
            // Reset before StartCapturing, so a signal left from an earlier capture or abort does
            // not end this wait at once.
            mr.Reset();

            quality = -1;
            if (_Scanner != null)
            {
                _Scanner.nTemplateType = mtype;
                UFS_STATUS _retV = _Scanner.ClearCaptureImageBuffer();
             
                _retV = _Scanner.StartCapturing();
                if (_retV != UFS_STATUS.OK)
                {
                    string error_msg = "";
                    UFScanner.GetErrorString(_retV, out error_msg);
                    CaptureExceptions.Add(error_msg);
                    if (TimeOutCumplied != "") { CaptureExceptions.Add(TimeOutCumplied); }
                    _imgdata = new byte[0];
                    Exceptions.AddRange(CaptureExceptions);
                }
                else
                {

                    // Blocks until the capture callback, the timeout handler, abort() or
                    // BeginInvoke sets mr. The timer armed in init() may have passed already, so
                    // the wait itself ends after TimeOut as that timer would.
                    if (!mr.WaitOne(_TimeOut)) { timerout_Elapsed(timerout, null); }
                    // _imgdata may still be the empty array from init(), or null after
                    // BeginInvoke.
                    imgdata = _imgdata;
                    
              
                    if (TimeOutCumplied != "") { CaptureExceptions.Add(TimeOutCumplied); }
                   // CaptureExceptions is cleared only in init(), so messages from earlier
                   // captures since then are returned again.
                   Exceptions.AddRange(CaptureExceptions);
                   

                }
            }
            else
            {
                Exceptions.Add("No se encontró ningun dispositivo de captura de huella Conectado");
            }

            return _Template;
        }

        /// <summary>
        /// Captures by polling: start, sleep, extract and check quality, then store the template.
        /// Once nimages templates are accepted, SelectTemplateEx picks one, and the image from the
        /// last capture is returned. Until then the result is null. quality ends as the last
        /// extraction's value.
        /// </summary>
        public byte[] GetenrollTemplateEx(int nimages, out List<string> Exceptions, out byte[] imgdata, out float quality, ImageFormatTorvinix imgFormat)
        {
            File.Delete(temporalpath);
            File.Delete(temporalpath2);

            quality = 0;
            // nimages sizes the loop; the input arrays allocated in init() grow to hold that many.
            MAX_TEMPLATE_INPUT_NUM = nimages;
            if (_EnrollTemplate_input.Length < nimages)
            {
                Array.Resize(ref _EnrollTemplate_input, nimages);
                Array.Resize(ref _EnrollTemplateSize_input, nimages);
                for (int i = 0; i < nimages; i++) { if (_EnrollTemplate_input[i] == null) _EnrollTemplate_input[i] = new byte[MAX_TEMPLATE_SIZE]; }
            }
            imgdata = null;
            _Template = null;
            Exceptions = new List<string>();

            if (_Scanner != null)
            {
                int template_size = 0;
                int qvalue = 0;

                byte[] pTemplate = new byte[MAX_TEMPLATE_SIZE];

                _Scanner.nTemplateType = mtype;
                // Low-quality or failed passes repeat the loop; only the count or the timer
                // started in init() ends it.
                while (_extract_num < MAX_TEMPLATE_INPUT_NUM && !_timeFinished)
                {
                    UFS_STATUS status = _Scanner.ClearCaptureImageBuffer();
                    //Extraigo la imagen capturada 1
                    status = _Scanner.StartCapturing();
                    // The capture fills the buffer in the background; it gets a second before the
                    // extraction.
                    Thread.Sleep(1000);

                    //Extraigo el template en formato torvinix
                    status = _Scanner.ExtractEx(MAX_TEMPLATE_SIZE, pTemplate, out template_size, out qvalue);
                    quality = qvalue;
                    if (status == UFS_STATUS.OK)
                    {
                        // With _Quality = 40 from init(), a qvalue of 35 is rejected and 40 is
                        // accepted.
                        if (qvalue < _Quality)
                        {
                            //Si la calidad es baja, la huella no se tomará en cuenta
                            Exceptions.Add("Calidad baja");
                        }
                        else
                        {
                            try
                            {
                                // The copy fails if template_size exceeds the slot's 1024 bytes;
                                // the message is added and the slot still counts below.
                                Array.Copy(pTemplate, 0, _EnrollTemplate_input[_extract_num], 0, template_size);
                            }
                            catch (Exception)
                            {
                                Exceptions.Add("Tamaño de Template no valido");
                            }
                            _EnrollTemplateSize_input[_extract_num] = template_size;
                            _extract_num++;

                            // Makes the capture callback wait for the finger to be lifted again.
                            _try_extract = false;
                            if (_extract_num == MAX_TEMPLATE_INPUT_NUM)
                            {
                                // All collected inputs go in and one template comes out.
                                status = _Scanner.SelectTemplateEx(MAX_TEMPLATE_SIZE, _EnrollTemplate_input, _EnrollTemplateSize_input, MAX_TEMPLATE_INPUT_NUM, _EnrollTemplate_output, _EnrollTemplateSize_output, _output_num);

                                if (status == UFS_STATUS.OK)
                                {
                                    _Template = new byte[MAX_TEMPLATE_SIZE];
                                    // Returns the template chosen by SelectTemplateEx.
                                    Array.Copy(_EnrollTemplate_output[0], 0, _Template, 0, _EnrollTemplateSize_output[0]);
                                    status = _Scanner.SaveCaptureImageBufferToBMP(temporalpath2);
                                    if (status != UFS_STATUS.OK)
                                    {
                                        string error_msg = "";
                                        UFScanner.GetErrorString(status, out error_msg);
                                        Exceptions.Add(error_msg);
                                    }
                                    else
                                    {
                                        try
                                        {
                                            // Uses the imgFormat argument directly; _imgFormat is
                                            // not changed here.
                                            if (imgFormat == ImageFormatTorvinix.BMP)
                                            {
                                                if (File.Exists(temporalpath2))
                                                {
                                                    imgdata = File.ReadAllBytes(temporalpath2);
                                                }

                                                File.Delete(temporalpath2);
                                            }
                                            else
                                            {
                                                status = _Scanner.SaveCaptureImageBufferToWSQ(temporalpath, 4);

                                                if (status != UFS_STATUS.OK)
                                                {
                                                    string error_msg = "";
                                                    UFScanner.GetErrorString(status, out error_msg);
                                                    Exceptions.Add(error_msg);
                                                }
                                                else
                                                {
                                                    if (File.Exists(temporalpath))
                                                    {
                                                        imgdata = File.ReadAllBytes(temporalpath);
                                                    }

                                                    File.Delete(temporalpath);
                                                }
                                            }
                                          
                                            
                                        }
                                        catch (Exception)
                                        {
                                            Exceptions.Add("no se pudo obtener la imagen en el formato " + imgFormat.ToString());
                                        }
                                    }
                                }
                                else
                                {
                                    string error_msg = "";
                                    UFScanner.GetErrorString(status, out error_msg);
                                    Exceptions.Add(error_msg);
                                }
                            }
                        }
                    }
                    else
                    {
                        string error_msg = "";
                        UFScanner.GetErrorString(status, out error_msg);
                        Exceptions.Add(error_msg);
                        if (TimeOutCumplied != "") { Exceptions.Add(TimeOutCumplied); }
                    }
                }
            }
            else
            {
                Exceptions.Add("No se encontró ningun dispositivo de captura de huella Conectado");
            }

            return _Template;
        }

       
        /// <summary>
        /// After this _Scanner is null, so both capture methods report no device until init() runs
        /// again.
        /// </summary>
        public void Uinit(out List<string> Exceptions)
        {
            Exceptions = new List<string>();
            try
            {
                UFS_STATUS status = ScannerManager.Uninit();
                _Scanner = null;
                if (status != UFS_STATUS.OK)
                {
                    string error_msg = "";
                    UFScanner.GetErrorString(status, out error_msg);
                    Exceptions.Add(error_msg);
                }
            }
            catch (Exception ex)
            {
                Exceptions.Add(ex.ToString());
            }



        }

        #region Implement Invoke
        /// <summary>
        /// Does not run the delegate. It clears the results, records a reader-disconnected message
        /// and sets mr so a blocked GetenrollTemplate returns; the result is null.
        /// </summary>
        public IAsyncResult BeginInvoke(Delegate method, object[] args)
        {
            this._Template = null;
            this._imgdata = null;
            CaptureExceptions.Add("Se desconecto el lector");
            mr.Set();
            return null;
        }

        public object EndInvoke(IAsyncResult result)
        {
            return null;
        }

        /// <summary>
        /// Returns null without running the delegate; InvokeRequired below is always false.
        /// </summary>
        public object Invoke(Delegate method, object[] args)
        {
            return null;
        }

        public bool InvokeRequired
        {
            get { 
                return false;
            }
        }
        #endregion
        #region IDisposable Members
      
        private bool disposed = false;

        /// <summary>
        /// Only marks the object disposed; the SDK and timer are left as they are, and Uinit is the
        /// method that releases the SDK.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        // Use C# destructor syntax for finalization code.
        ~ReaderTorvinix()
        {
            // Simply call Dispose(false).
            Dispose(false);
        }

        /// <summary>
        /// No resources are released on either path; only the flag is set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // Check to see if Dispose has already been called.
                if (!disposed)
                    if (disposing)
                    {
                    }
                    disposed = true;
        }
        #endregion
    }
}
