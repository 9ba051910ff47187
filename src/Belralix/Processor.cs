/*
 * Handles one HTTP request at a time. It reads key=value parameters from the request and runs the
 * requested fingerprint, iris, camera, voice, barcode, document scanner, printer, signature pad or
 * image-file work on worker threads. It writes the collected results back as JSON or inside a
 * localjsonpCallback wrapper. ProcessRequest parses the parameters, starts one thread per listed
 * device and blocks on the rstthread event. Each action method fills its own Response, adds it to
 * a shared synchronized collection, and sets the event when the request need not wait. Otherwise a
 * monitor thread sets the event once every device thread has ended. Overlapping requests on one
 * instance would overwrite each other's fields.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Data.OleDb;
using System.Configuration;
using System.IO;
using System.Web.UI;
using System.Data;
using System.Threading;
using Calrilix.ReaderCodeBar;
using System.Drawing.Imaging;
using Calrilix.FingerReader;
using Calrilix.FaceReader;
using Norratix.VoiceReader;
using Calrilix.Printer;
using Calrilix.FingerM34x4x2;
using Calrilix.Signpad;
using Calrilix.FingerReaderF;
using Calrilix.Iris;
using System.Drawing;
using Calrilix.Neuro.Funciones;
using Calrilix.DocummentScanner;
using System.ServiceModel;
using System.Net;
using System.Windows.Forms;
using Calrilix.Biometrics;
using Calrilix.Comunes;


namespace Belralix
{
    /// <summary>
    /// Holds one reader object per device kind, built once in the constructor and reused by every
    /// request. It also holds one worker thread, one Response and one error list per device, which
    /// each request creates anew.
    /// </summary>
    public class Processor
    {
        private Calrilix.ReaderCodeBar.CodeBar ReaderCodeBar;

        private Calrilix.FingerReader.ReaderTorvinix ReaderFingerS;
        private Calrilix.FaceReader.CalrilixCamCapture ReaderFace;
        private Norratix.VoiceReader.CalrilixVoiceCapture ReaderVoice;
        private Calrilix.Printer.DefaultPrinter PrinterDevice;
        private Calrilix.Signpad.Signpad SignerReader;
        private Calrilix.FingerM34x4x2.ReaderM3 ReaderFingerM3;

        private Calrilix.FingerReaderF.ReaderCalrilix ReaderFingerF;
        private Calrilix.Iris.CalrilixIrisDuo ReaderIris;

        /// <summary>
        /// Not built in the constructor; ProcessRequest creates it on the first request from the
        /// PathExe setting and reuses it afterwards.
        /// </summary>
        private DocummentScanner docummentScanner;
        /// <summary>
        /// The request being answered. ProcessRequest stores it before parsing and writes the reply
        /// through it at the end.
        /// </summary>
        private System.Net.HttpListenerContext context = null;
        /// <summary>
        /// Each action method replaces its own list when it starts and appends every error its
        /// reader calls return. An empty list is what lets a capture count as successful.
        /// </summary>
        List<String> TotalErrorsIris;
        List<String> TotalErrorsFace;
        List<String> TotalErrorsVoice;
        List<String> TotalErrorsFile;
        List<String> TotalErrorsFinger;
        List<String> TotalErrorsCodebar;
        List<String> TotalErrorsDocumment;
        List<String> TotalErrorsPrinter;
        List<String> TotalErrorsSigner;
        /// <summary>
        /// One result object per device, replaced by that device's action at the start of each run.
        /// rp is the request-level result that carries parse and parameter errors.
        /// </summary>
        Response rpFinger, rpIris, rpFace, rpFile, rpCodebar, rpVoice, rpDocumment, rpPrinter, rpSigner;
        Response rp;
        /// <summary>
        /// Passed into every Response and ResponseDevicesConected this class creates.
        /// </summary>
        private DataMachine _CurrentMachine;
        /// <summary>
        /// Written by whichever action thread reaches that point, and by the error paths. The value
        /// left after the wait decides whether the reply serializes ResponseRequest or
        /// rpDevicesConnected. For example, DEVICE=1,3 with a GETDEVICES METHOD leaves GETDEVICES,
        /// so the device list is sent.
        /// </summary>
        Commons.METHOD MethodRequest;
        /// <summary>
        /// Filled by the GETDEVICES branches and by the Futronic no-reader path. Several device
        /// threads add to it at once, which is why it is a SynchronizedCollection.
        /// </summary>
        SynchronizedCollection<ResponseDevicesConected> rpDevicesConnected;
        List<String> TotalErrors;
        /// <summary>
        /// Shared by every action thread of the current request. Each thread adds its own Response
        /// here, and the reply serializes the whole collection.
        /// </summary>
        private SynchronizedCollection<Response> ResponseRequest;
        /// <summary>
        /// Bound in the constructor to the private ProcessRequest, so code holding a Processor can
        /// hand it an HttpListenerContext by reference.
        /// </summary>
        public delegateProcessRequest _ProcessRequest;
        private Calrilix.Neuro.Funciones.IFuncionesNeuro Neuro;
        /// <summary>
        /// Loop flag of monitor. ProcessRequest sets it to true before each monitor start. Clearing
        /// it through Alv makes monitor leave its loop and set the event.
        /// </summary>
        private bool alv = true;
        private Thread threadIris = null;
        private Thread ThreadFinger = null;
        private Thread ThreadFace = null;
        private Thread ThreadDocumment = null;
        private Thread ThreadPrinter = null;
        private Thread ThreadSigner = null;
        private Thread ThreadCodebar = null;
        private Thread ThreadFile = null;
        private Thread ThreadVoice = null;
        /// <summary>
        /// The monitor thread of the current request. Both the wait cleanup and RESET abort it.
        /// </summary>
        private Thread Alive = null;
        private bool commonfunction = false;
        private string _SerialCOM = "";
        /// <summary>
        /// Starts unsignaled. ProcessRequest resets it before starting devices and then blocks on
        /// it. Any action thread, the monitor or an error path releases that wait by setting it.
        /// Being a manual-reset event, it stays signaled until the next request resets it.
        /// </summary>
        private ManualResetEvent rstthread = new ManualResetEvent(false);
        /// <summary>
        /// Writing false stops a running monitor loop, and monitor then sets the event, which
        /// releases a waiting ProcessRequest.
        /// </summary>
        public bool Alv
        {
            get { return alv; }
            set { alv = value; }
        }
        public Calrilix.ReaderCodeBar.CodeBar ReaderCodeBar1
        {
            get { return ReaderCodeBar; }
            set { ReaderCodeBar = value; }
        }
        public Norratix.VoiceReader.CalrilixVoiceCapture ReaderVoice1
        {
            get { return ReaderVoice; }
            set { ReaderVoice = value; }
        }
        public Calrilix.FaceReader.CalrilixCamCapture ReaderFace1
        {
            get { return ReaderFace; }
            set { ReaderFace = value; }
        }
        public Calrilix.FingerM34x4x2.ReaderM3 ReaderFingerM31
        {
            get { return ReaderFingerM3; }
            set { ReaderFingerM3 = value; }
        }
        public Calrilix.FingerReader.ReaderTorvinix ReaderFingerS1
        {
            get { return ReaderFingerS; }
            set { ReaderFingerS = value; }
        }

        public Calrilix.FingerReaderF.ReaderCalrilix ReaderFingerF1
        {
            get { return ReaderFingerF; }
            set { ReaderFingerF = value; }
        }
        public Calrilix.Iris.CalrilixIrisDuo ReaderIris1
        {
            get { return ReaderIris; }
            set { ReaderIris = value; }
        }
        /// <summary>
        /// The context of the request now being handled, or the last one handled.
        /// </summary>
        public System.Net.HttpListenerContext Context
        {
            get { return context; }
            set { context = value; }
        }
        /// <summary>
        /// These thread properties return the objects the current request created. Each new request
        /// replaces them, so a reference taken from outside stops matching after the next request.
        /// </summary>
        public System.Threading.Thread ThreadIris
        {
            get { return threadIris; }
            set { threadIris = value; }
        }
        public System.Threading.Thread ThreadFace1
        {
            get { return ThreadFace; }
            set { ThreadFace = value; }
        }
        public System.Threading.Thread ThreadFinger1
        {
            get { return ThreadFinger; }
            set { ThreadFinger = value; }
        }
        public System.Threading.Thread ThreadCodebar1
        {
            get { return ThreadCodebar; }
            set { ThreadCodebar = value; }
        }
        public System.Threading.Thread ThreadFile1
        {
            get { return ThreadFile; }
            set { ThreadFile = value; }
        }
        public System.Threading.Thread ThreadVoice1
        {
            get { return ThreadVoice; }
            set { ThreadVoice = value; }
        }
        public System.Threading.Thread Alive1
        {
            get { return Alive; }
            set { Alive = value; }
        }
        /// <summary>
        /// Passed into every response object, so a change here shows in responses created
        /// afterwards.
        /// </summary>
        public DataMachine CurrentMachine
        {
            get { return _CurrentMachine; }
            set { _CurrentMachine = value; }
        }
        #region Documment
        /// <summary>
        /// Null until the first request, which builds the scanner on demand.
        /// </summary>
        public Calrilix.DocummentScanner.DocummentScanner DocummentScanner
        {
            get { return docummentScanner; }
            set { docummentScanner = value; }
        }
        public System.Threading.Thread ThreadDocumment1
        {
            get { return ThreadDocumment; }
            set { ThreadDocumment = value; }
        }
        #endregion
        public Calrilix.Printer.DefaultPrinter PrinterDevice1
        {
            get { return PrinterDevice; }
            set { PrinterDevice = value; }
        }
        public System.Threading.Thread ThreadPrinter1
        {
            get { return ThreadPrinter; }
            set { ThreadPrinter = value; }
        }
        public Calrilix.Signpad.Signpad SignDeviceReader
        {
            get { return SignerReader; }
            set { SignerReader = value; }
        }
        public System.Threading.Thread ThreadSigner1
        {
            get { return ThreadSigner; }
            set { ThreadSigner = value; }
        }

        #region delegates Metodos
        /// <summary>
        /// The context is passed by reference, matching ProcessRequest's signature.
        /// </summary>
        public delegate void delegateProcessRequest(ref System.Net.HttpListenerContext xContext);
        #endregion
        #region Metodos
        /// <summary>
        /// Builds every reader except the document scanner. The barcode reader gets the COM port
        /// and the Path setting. The printer and signature pad also read Path, the M3 reader gets
        /// the process working directory, and the iris reader gets the score and area values.
        /// </summary>
        public Processor(string SerialCOM, DataMachine currentMachine, int irisScore, int IrisArea)
        {
            _CurrentMachine = currentMachine;
            // Exposes the private request handler through the public delegate field.
            _ProcessRequest = this.ProcessRequest;
            _SerialCOM = SerialCOM;
            ReaderCodeBar = new CodeBar(_SerialCOM, ConfigurationManager.AppSettings["Path"]);
            ReaderFingerF = new Calrilix.FingerReaderF.ReaderCalrilix();
            ReaderFingerS = new Calrilix.FingerReader.ReaderTorvinix();
            ReaderFingerM3 = new Calrilix.FingerM34x4x2.ReaderM3(Environment.CurrentDirectory);
            ReaderIris = new Calrilix.Iris.CalrilixIrisDuo(irisScore, IrisArea);
            ReaderFace = new Calrilix.FaceReader.CalrilixCamCapture();
            ReaderVoice = new Norratix.VoiceReader.CalrilixVoiceCapture();
            Neuro = new Calrilix.Neuro.Funciones.FuncionesNeuro();
            PrinterDevice = new Calrilix.Printer.DefaultPrinter(ConfigurationManager.AppSettings["Path"]);
            SignerReader = new Signpad(ConfigurationManager.AppSettings["Path"]);
        }
        /// <summary>
        /// Polls every 100 ms. The null checks pass once ProcessRequest has created all nine
        /// threads, which it does before starting any of them. A thread never started reports
        /// IsAlive as false, so only the started ones are counted. With DEVICE=1, only the finger
        /// thread runs, and its end makes all nine report not alive.
        /// </summary>
        public void monitor()
        {
            while (alv)
            {
                if (threadIris != null && ThreadFinger != null && ThreadCodebar != null && ThreadFace != null && ThreadFile != null && ThreadVoice != null && ThreadDocumment != null && ThreadPrinter != null && ThreadSigner != null)
                {
                    if (threadIris.IsAlive == false && ThreadFinger.IsAlive == false && ThreadCodebar.IsAlive == false && ThreadFace.IsAlive == false && ThreadFile.IsAlive == false && ThreadVoice.IsAlive == false && ThreadDocumment.IsAlive == false && ThreadPrinter.IsAlive == false && ThreadSigner.IsAlive == false)
                    {
                        // Releases ProcessRequest's wait when the devices finished without any of
                        // them setting the event themselves.
                        rstthread.Set();
                        break;
                    }
                }
                Thread.Sleep(100);
            }
            // Also reached when alv is cleared from outside, so a stopped monitor still releases
            // the waiting request.
            rstthread.Set();
        }
        /// <summary>
        /// Parses the request into requestParams and starts the listed device threads. It waits for
        /// the event, aborts readers and threads, then serializes either the device list or the
        /// collected responses into the reply. Parse and parameter errors replace the collected
        /// responses with the single rp result. Every error path sets the event so the request is
        /// not left waiting.
        /// </summary>
        [STAThread]
        private void ProcessRequest(ref System.Net.HttpListenerContext xContext)
        {
            // Declared outside the try so the reply step can still read JSONFORMAT after a parse
            // failure. Keys are stored upper-cased and values unchanged.
            System.Collections.Generic.Dictionary<String, String> requestParams = new System.Collections.Generic.Dictionary<String, String>();
            try
            {
                // Lazy creation: the PathExe setting is read only once for the life of this
                // instance.
                if (docummentScanner == null)
                {
                    docummentScanner = new DocummentScanner(System.Configuration.ConfigurationManager.AppSettings["PathExe"]);
                }
                context = xContext;
                rpDevicesConnected = new SynchronizedCollection<ResponseDevicesConected>();
                // New Thread objects each request, because a Thread can be started only once.
                threadIris = new Thread(new ParameterizedThreadStart(IrisAction));
                ThreadFinger = new Thread(new ParameterizedThreadStart(fingerAction));
                ThreadCodebar = new Thread(new ParameterizedThreadStart(CodeBarAction));
                ThreadFace = new Thread(new ParameterizedThreadStart(FaceAction));
                ThreadFile = new Thread(new ParameterizedThreadStart(FileAction));
                ThreadVoice = new Thread(new ParameterizedThreadStart(VoiceAction));
                ThreadDocumment = new Thread(new ParameterizedThreadStart(DocummentAction));
                ThreadPrinter = new Thread(new ParameterizedThreadStart(PrinterAction));
                ThreadSigner = new Thread(new ParameterizedThreadStart(SignerAction));
                // These four device threads run in single-threaded apartments; the other new
                // threads keep the default apartment.
                ThreadDocumment.SetApartmentState(ApartmentState.STA);
                ThreadFinger.SetApartmentState(ApartmentState.STA);
                ThreadPrinter.SetApartmentState(ApartmentState.STA);
                ThreadSigner.SetApartmentState(ApartmentState.STA);
                TotalErrors = new List<string>();
                rp = new Response(_CurrentMachine);
                // A fresh collection per request, so responses from earlier requests are not sent
                // again.
                ResponseRequest = new SynchronizedCollection<Response>();
                // The reply bytes are also produced with Encoding.Default, so the header encoding
                // and the body agree.
                context.Response.ContentEncoding = System.Text.Encoding.Default;
                Stream StreamData = context.Request.InputStream;
                string Entrada = "";
                string[] POSTs = { };
                // Any method other than GET is read from the body; GET reads the URL query string
                // instead.
                if (context.Request.HttpMethod != "GET")
                {
                     // Disposing the reader also closes the request input stream.
                     using (StreamReader reader = new StreamReader(StreamData, context.Request.ContentEncoding))
                     {
                        Entrada = reader.ReadToEnd();
                        // UnescapeDataString decodes %XX sequences but leaves '+' unchanged, so
                        // base64 '+' characters survive. The whole body is decoded before
                        // splitting, so a %26 or %3D inside a value becomes a separator.
                        Entrada = Uri.UnescapeDataString(Entrada);
                     }
                    Console.WriteLine(Entrada + DateTime.Now.ToString());
                    POSTs = Entrada.Split('&');
                }
                else
                {
                    string get = "";
                    if (context.Request.Url.Query.Length > 0)
                    {
                        // Drops the leading '?' of the query string before decoding.
                        get = context.Request.Url.Query.Substring(1);
                        get = Uri.UnescapeDataString(get);
                        POSTs = get.Split('&');
                    }
                    Console.WriteLine(get + DateTime.Now.ToString());
                }
                try
                {
                    
                    // Each pair is split on '='. For example, DEVICE=1,2&METHOD=3 yields the keys
                    // DEVICE and METHOD with values "1,2" and "3".
                    foreach (string POST in POSTs)
                    {
                        string[] ParamsKeyValue=null;
                        // Base64 values can end in '='. For these keys, everything after the first
                        // '=' is kept as the value. DATATOPRINT=QUJD== splits into four parts, and
                        // part 1 is then rewritten to "QUJD==". The TEMPLATE= test is
                        // case-insensitive and also matches FINGERTEMPLATE=, IRISTEMPLATE= and
                        // EXTRACTTEMPLATE=.
                        if(POST.Contains("DATATOPRINT") || POST.ToUpper().Contains("TEMPLATE="))
                        {
                            ParamsKeyValue=POST.Split('=');
                            ParamsKeyValue[1]=POST.Substring(POST.IndexOf('=')+1,POST.Length-(POST.IndexOf('=')+1));
                        }
                        else
                        {
                            // For other keys only the first two parts are used, so A=B=C stores
                            // "B" for A.
                            ParamsKeyValue = POST.Split('=');
                        }
                        
                        // A pair without '=', or an empty body that splits into one empty string,
                        // records an error and stops parsing. Pairs already read stay in
                        // requestParams.
                        if (ParamsKeyValue.Length > 1)
                        {
                            // A repeated key makes Add throw ArgumentException, which the catch
                            // below turns into the same invalid-parameters error.
                            requestParams.Add(ParamsKeyValue[0].ToUpper(), ParamsKeyValue[1]);
                        }
                        else
                        {
                            rp.Result = false;
                            rp.Errors.Add("Parametros inválidos");
                            break;
                        }
                    }
                }
                catch (System.ArgumentException)
                {
                    rp.Result = false;
                    rp.Errors.Add("Parametros inválidos");
                }
                // Runs even when parsing recorded an error, as long as one pair was stored. With
                // A=1&B the missing DEVICE key then throws KeyNotFoundException, which is handled
                // by the outer catch.
                if (requestParams.Count > 0)
                {
                    try
                    {
                        // Cleared before any device starts, so a Set left over from the previous
                        // request does not release this wait at once.
                        rstthread.Reset();
                        // All four keys are required whatever the device, and a missing one throws
                        // KeyNotFoundException. They are decoded a second time, so a
                        // double-encoded value such as 1%252C2 ends up as "1,2".
                        requestParams["DEVICE"] = Uri.UnescapeDataString(requestParams["DEVICE"]);
                        requestParams["USEDEV"] = Uri.UnescapeDataString(requestParams["USEDEV"]);
                        requestParams["RESOLUTION"] = Uri.UnescapeDataString(requestParams["RESOLUTION"]);
                        requestParams["RUTA"] = Uri.UnescapeDataString(requestParams["RUTA"]);
                        // Default when the client sends no format; the reply step compares it with
                        // Commons.JSONFORMAT.JSON.
                        if (requestParams.ContainsKey("JSONFORMAT") == false)
                        {
                            requestParams.Add("JSONFORMAT", "0");
                        }
                        // Comma-separated device codes, so DEVICE=1,4 gives "1" and "4". A
                        // non-numeric code makes Convert.ToInt32 throw FormatException, which
                        // reaches the outer catch.
                        string[] services = requestParams["DEVICE"].Split(',');
                        // RESET stops the monitor, the readers and every device thread, then ends
                        // the whole process. No reply is written because the process is gone.
                        if (Convert.ToInt32(requestParams["METHOD"]) == (int)Commons.METHOD.RESET)
                        {
                            if (Alive != null)
                            {
                                Alive.Abort();
                            }
                            if (ReaderFingerS1 != null)
                            {
                                ReaderFingerS1.abort();
                            }
                            if (ReaderIris1 != null)
                            {
                                ReaderIris1.abort(); 
                            }
                            if (ReaderCodeBar1 != null)
                            {
                               ReaderCodeBar1.abort(); 
                            }
                            if (ThreadCodebar1 != null)
                            {
                                ThreadCodebar1.Abort();
                            }
                            if (ThreadFinger1 != null)
                            {
                                ThreadFinger1.Abort();
                            }
                            if (ThreadIris != null)
                            {
                                 ThreadIris.Abort();
                             }
                            if (ThreadFace != null)
                            {
                               ThreadFace.Abort();
                            }
                            if (ThreadFile != null)
                            {
                                ThreadFile.Abort();
                            }
                            if (ThreadVoice != null)
                            {
                                ThreadVoice.Abort();
                            }
                            if (ThreadDocumment != null)
                            {
                               ThreadDocumment.Abort();
                            }
                            if (ThreadPrinter != null)
                            {
                                ThreadPrinter.Abort();
                            }
                            if (ThreadSigner != null)
                            {
                                 ThreadSigner.Abort();
                             }
                          
                            System.Diagnostics.Process.GetCurrentProcess().Kill();

                        }
                       
                        // The enum cast never throws, so a number outside the listed cases starts
                        // no thread. Every started thread receives the same requestParams
                        // dictionary.
                        foreach (string service in services)
                        {
                            switch ((Commons.DEVICE)Convert.ToInt32(service))
                            {
                                case Commons.DEVICE.FINGERREAD:
                                    ThreadFinger.Start(requestParams);
                                    break;
                                case Commons.DEVICE.IRISREAD:
                                    threadIris.Start(requestParams);
                                    break;
                                case Commons.DEVICE.CODEBARREAD:
                                    ThreadCodebar.Start(requestParams);
                                    break;
                                case Commons.DEVICE.CAM:
                                    ThreadFace.Start(requestParams);
                                    break;
                                case Commons.DEVICE.FILE:
                                    ThreadFile.Start(requestParams);
                                    break;
                                case Commons.DEVICE.VOICE:
                                    ThreadVoice.Start(requestParams);
                                    break;
                                case Commons.DEVICE.DOCUMMENTSCANNER:
                                    ThreadDocumment.Start(requestParams);
                                    break;
                                case Commons.DEVICE.PRINTER:
                                    ThreadPrinter.Start(requestParams);
                                    break;
                                case Commons.DEVICE.SIGNER:
                                    ThreadSigner.Start(requestParams);
                                    break;
                            }
                        }
                        // The monitor answers once every device's thread has ended, also when none
                        // of them signals (WAIT=0 with an unknown device or reader).
                        alv = true;
                        Alive = new Thread(monitor);
                        Alive.Start();
                        // Blocks until the first Set. That comes from an action with WAIT off or
                        // WAIT_WITH_CODE on, from an action error, or from the monitor once all
                        // device threads ended.
                        rstthread.WaitOne();
                        // After release, the monitor and readers are stopped first and then the
                        // threads still running are aborted. Results already added stay in
                        // ResponseRequest.
                        if (Alive != null)
                        {
                            Alive.Abort();
                        }
                        if (ReaderFingerS1 != null)
                        {
                            ReaderFingerS1.abort();
                        }
                        if (ReaderIris1 != null)
                        {
                            ReaderIris1.abort();
                        }
                        if (ReaderCodeBar1 != null)
                        {
                            ReaderCodeBar1.abort();
                        }
                        if (ThreadCodebar1 != null)
                        {
                            ThreadCodebar1.Abort();
                        }
                        if (ThreadFinger1 != null)
                        {
                            ThreadFinger1.Abort();
                        }
                        if (ThreadIris != null)
                        {
                            ThreadIris.Abort();
                        }
                        if (ThreadFace != null)
                        {
                            ThreadFace.Abort();
                        }
                        if (ThreadVoice != null)
                        {
                            ThreadVoice.Abort();
                        }
                        if (ThreadPrinter != null)
                        {
                            ThreadPrinter.Abort();
                        }
                        if (ThreadSigner != null)
                        {
                            ThreadSigner.Abort();
                        }
                    }
                    catch (System.InvalidCastException)
                    {
                        rp.Result = false;
                        rp.Errors.Add("Valor de los parametros Inválido");

                    }
                    catch (System.ArgumentException)
                    {   
                        rp.Result = false;
                        rp.Errors.Add("No se encotro el parametro");
                    }
                }
                else
                {
                    rp.Result = false;
                    rp.Errors.Add("no hay parametros");
                }
                // A parse or parameter error discards any device results and sends rp alone. The
                // event is set here so nothing waits on it.
                if (rp.Result == false && rp.Errors.Count > 0)
                {
                    ResponseRequest.Clear();
                    ResponseRequest.Add(rp);
                    MethodRequest = Commons.METHOD.UNKNOWN;
                     rstthread.Set();
                }
             }
            catch (System.InvalidCastException)
            {
                MethodRequest = Commons.METHOD.UNKNOWN;
                rp.Result = false;
                ResponseRequest.Clear();
                ResponseRequest.Add(rp);
                rp.Errors.Add("Parametos invalidos, El valor de los parametros es invalido porcessor invalid cast");
                rstthread.Set();
            }
            catch (System.ArgumentException)
            {
                rp.Result = false;
                ResponseRequest.Clear();
                MethodRequest = Commons.METHOD.UNKNOWN;
                ResponseRequest.Add(rp);
                rp.Errors.Add("Parametos invalidos, El valor de los parametros es invalido processor argument exeption");
                rstthread.Set();
            }
            catch (System.FormatException)
            {
                rp.Result = false;
                ResponseRequest.Clear();
                MethodRequest = Commons.METHOD.UNKNOWN;
                ResponseRequest.Add(rp);
                rp.Errors.Add("Parametos invalidos, El valor de los parametros es invalido porcessor formta exception");
                rstthread.Set();

            }
            catch (System.Collections.Generic.KeyNotFoundException)
            {
                rp.Result = false;
                ResponseRequest.Clear();
                MethodRequest = Commons.METHOD.UNKNOWN;
                ResponseRequest.Add(rp);
                rp.Errors.Add("Parametos invalidos, El valor de los parametros es invalido processor key not found");
                rstthread.Set();
            }
            catch (Exception)
            {
            }
            // Writes the reply: serialize, optionally wrap, set the CORS headers and length, then
            // write the bytes and close.
            try
            {

                //procesar la respuesta 
                byte[] buffer = new byte[0];
                // MethodRequest, as left by the device threads, picks the payload: the device list
                // for GETDEVICES and the response collection otherwise.
                if (MethodRequest != Commons.METHOD.GETDEVICES)
                {
                    if (requestParams.ContainsKey("JSONFORMAT") == false)
                    {
                        requestParams.Add("JSONFORMAT", "0");
                    }
                    if (Convert.ToInt32(requestParams["JSONFORMAT"]) == (int)Commons.JSONFORMAT.JSON)
                    {
                        buffer = System.Text.Encoding.Default.GetBytes(GetStringResponse(ResponseRequest));
                    }
                    else
                    {
                        // Escapes braces, brackets, parentheses and quotes with a backslash and
                        // places the JSON inside a string field of localjsonpCallback. For
                        // example, [{"Result":true}] becomes \[\{\"Result\":true\}\].
                        buffer = System.Text.Encoding.Default.GetBytes("localjsonpCallback({\"response\":\"" + GetStringResponse(ResponseRequest).Replace("{", "\\{").Replace("}", "\\}").Replace("[", "\\[").Replace("]", "\\]").Replace("(", "\\(").Replace(")", "\\)").Replace("\"", "\\\"") + "\"})");
                    }

                }
                else
                {
                    if (Convert.ToInt32(requestParams["JSONFORMAT"]) == (int)Commons.JSONFORMAT.JSON)
                    {
                        buffer = System.Text.Encoding.Default.GetBytes(GetStringResponse(rpDevicesConnected));
                    }
                    else 
                    {
                        buffer = System.Text.Encoding.Default.GetBytes("localjsonpCallback({\"response\":\"" + GetStringResponse(rpDevicesConnected).Replace("{", "\\{").Replace("}", "\\}").Replace("[", "\\[").Replace("]", "\\]").Replace("(", "\\(").Replace(")", "\\)").Replace("\"", "\\\"") + "\"})");
                    }
                }
                // Any origin may read the reply, and the X-Requested-With header is allowed.
                context.Response.Headers.Add("Access-Control-Allow-Origin", "*");
                context.Response.Headers.Add("Access-Control-Allow-Headers", "X-Requested-With");
                // The length is set before writing, so HttpListener sends a Content-Length header
                // rather than a chunked body.
                context.Response.ContentLength64 = buffer.Length;
                context.Response.OutputStream.Write(buffer, 0, buffer.Length);
                context.Response.OutputStream.Close();
                context.Response.OutputStream.Flush();

            }
            catch (Exception)
            {
                rstthread.Set();
            }
        }
        #region actions SIGN
        /// <summary>
        /// Signature pad worker. For IDENTIFY it reads a signature image from the pad that USEDEV
        /// selects and returns it as base64. For GETDEVICES it adds the connected pads to the
        /// device list. Like the other workers, it adds its response and sets the event unless WAIT
        /// asks to wait.
        /// </summary>
        private void SignerAction(Object paramsx)
        {
            // The same dictionary instance is shared with every device thread of the request.
            System.Collections.Generic.Dictionary<String, String> @params = (System.Collections.Generic.Dictionary<String, String>)paramsx;
            rpSigner = new Response(_CurrentMachine);
            TotalErrorsSigner = new List<string>();
            try
            {
                // DATATOPRINT is required on this path, so leaving it out ends in the
                // KeyNotFoundException catch.
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.IDENTIFY)
                {
                    MethodRequest = Commons.METHOD.IDENTIFY;
                    List<String> errors = new List<string>();
                    String _ImagePrint = @params["DATATOPRINT"];
                    // USEDEV selects the pad. A null result makes Convert.ToBase64String throw
                    // ArgumentNullException, which lands in the general catch below.
                    byte[] firm = SignDeviceReader.GetSignImage(Convert.ToInt32(@params["USEDEV"]));
                    TotalErrorsSigner.AddRange(errors);
                    // Nothing fills errors on this path, so the success branch is taken whenever
                    // GetSignImage returns.
                    if (TotalErrorsSigner.Count <= 0)
                    {
                        if (TotalErrorsSigner.Count > 0)
                        {
                            rpSigner.Result = false;
                            rpSigner.Errors.AddRange(TotalErrorsPrinter);
                        }
                        else
                        {
                            rpSigner.Result = true;
                            rpSigner.ImageSign = Convert.ToBase64String(firm);
                        }
                    }
                    else
                    {
                        rpSigner.Result = false;
                        rpSigner.Errors.AddRange(TotalErrorsSigner);
                    }
                }

                // State is true when at least one pad is found. Each pad's Id and SerialNumber
                // become the Device Id and Nombre.
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.GETDEVICES)
                {

                    MethodRequest = Commons.METHOD.GETDEVICES;
                    List<string> errors = new List<string>();
                    List<Calrilix.Signpad.SignPad> devices = SignDeviceReader.GetSignDevicesConncetd();
                    bool state = false;
                    if (devices.Count > 0)
                    {
                        state = true;
                    }
                    List<Device> Listdev = new List<Device>();
                    foreach (var item in devices)
                    {
                        Listdev.Add(new Device() { Id = item.Id, Nombre = item.SerialNumber });
                    }
                    rpDevicesConnected.Add(new ResponseDevicesConected(_CurrentMachine) { Device = Commons.DEVICE.SIGNER, State = state, ListDev = Listdev });
                }
                // The response is added for GETDEVICES too; the reply step then serializes the
                // device list instead, based on MethodRequest.
                rpSigner.DevSource = Commons.DEVICE.SIGNER;
                ResponseRequest.Add(rpSigner);
                // Captures pause 100 ms after adding their result before they may set the event;
                // device listings set it at once.
                if (Convert.ToInt32(@params["METHOD"]) != (int)Commons.METHOD.GETDEVICES)
                {
                    Thread.Sleep(100);
                }
                // WAIT=0 sets the event. So does WAIT=1 with WAIT_WITH_CODE=2, because any
                // non-zero value converts to true. WAIT=1 with WAIT_WITH_CODE=0 leaves the release
                // to the monitor. Both keys must be present, or the KeyNotFoundException catch
                // runs.
                if (Convert.ToBoolean(Convert.ToInt32(@params["WAIT"])) != true || Convert.ToBoolean(Convert.ToInt32(@params["WAIT_WITH_CODE"])))
                {
                    rstthread.Set();
                }
            }
            catch (ThreadAbortException)
            {
                // The request has its answer when its threads are aborted: the answer stays as it is.
            }
            catch (System.Collections.Generic.KeyNotFoundException)
            {
                // Marks the result failed, adds it and sets the event, so the request answers at
                // once with this error.
                rpSigner.Result = false;
                rpSigner.Errors.Add("Parametos invalidos, no se encontro uno o más parametros de entrada");
                ResponseRequest.Add(rpSigner);
                rstthread.Set();
            }
            catch (Exception e)
            {
                rpSigner.Result = false;
                // The full exception text is placed in the error message returned to the client.
                rpSigner.Errors.Add("Parametos invalidos, El valor de los parametros es invalido " + e.ToString());
                ResponseRequest.Add(rpSigner);
                rstthread.Set();
            }
        }
       
        #endregion
        #region actions printer
        /// <summary>
        /// Printer worker. For IDENTIFY it decodes DATATOPRINT from base64 and prints it as the
        /// FILETYPE document type on the printer USEDEV selects. For GETDEVICES it lists the
        /// connected printers. The response-and-release steps match the other workers.
        /// </summary>
        private void PrinterAction(Object paramsx)
        {
            System.Collections.Generic.Dictionary<String, String> @params = (System.Collections.Generic.Dictionary<String, String>)paramsx;
            rpPrinter = new Response(_CurrentMachine);
            TotalErrorsPrinter = new List<string>();
            try
            {
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.IDENTIFY)
                {
                    MethodRequest = Commons.METHOD.IDENTIFY;
                    List<String> errors = new List<string>();
                    String _ImagePrint = @params["DATATOPRINT"];
                    // Invalid base64 throws FormatException, which ends in the general catch with
                    // the exception text.
                    byte[] image = Convert.FromBase64String(_ImagePrint);
                    PrinterDevice.print(image, (Calrilix.Printer.DefaultPrinter.DocumentType)Convert.ToInt32(@params["FILETYPE"]), Convert.ToInt32(@params["USEDEV"]));
                    TotalErrorsPrinter.AddRange(errors);
                    // Nothing fills errors here, so a print call that returns without throwing
                    // counts as success.
                    if (TotalErrorsPrinter.Count <= 0)
                    {
                        if (TotalErrorsPrinter.Count > 0)
                        {
                            rpPrinter.Result = false;
                            rpPrinter.Errors.AddRange(TotalErrorsPrinter);
                        }
                        else
                        {
                            rpPrinter.Result = true;
                        }
                    }
                    else
                    {
                        rpPrinter.Result = false;
                        rpPrinter.Errors.AddRange(TotalErrorsPrinter);
                    }
                }

                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.GETDEVICES)
                {

                    MethodRequest = Commons.METHOD.GETDEVICES;
                    List<String> errors = new List<string>();
                    // Each printer's Id_printer and Name_printer become the Device Id and Nombre.
                    // State is true when the list is not empty.
                    List<Calrilix.Printer.PrinterDevice> devices = PrinterDevice.GetPrintersConncetd();
                    bool state=false;
                    if(devices.Count>0)
                    {
                        state = true;
                    }
                    List<Device> Listdev = new List<Device>();
                    foreach (var item in devices)
                    {
                        Listdev.Add(new Device() { Id = item.Id_printer, Nombre= item.Name_printer});
                    }
                    rpDevicesConnected.Add(new ResponseDevicesConected(_CurrentMachine) { Device=Commons.DEVICE.PRINTER,State=state,ListDev=Listdev});
                }
                rpPrinter.DevSource = Commons.DEVICE.PRINTER;
                ResponseRequest.Add(rpPrinter);
                if (Convert.ToInt32(@params["METHOD"]) != (int)Commons.METHOD.GETDEVICES)
                {
                    Thread.Sleep(100);
                }
                if (Convert.ToBoolean(Convert.ToInt32(@params["WAIT"])) != true || Convert.ToBoolean(Convert.ToInt32(@params["WAIT_WITH_CODE"])))
                {
                    rstthread.Set();
                }
            }
            catch (ThreadAbortException)
            {
                // The request has its answer when its threads are aborted: the answer stays as it is.
            }
            catch (System.Collections.Generic.KeyNotFoundException)
            {
                rpPrinter.Result = false;
                rpPrinter.Errors.Add("Parametos invalidos, no se encontro uno o más parametros de entrada");
                ResponseRequest.Add(rpPrinter);
                rstthread.Set();
            }
            catch (Exception e)
            {
                rpPrinter.Result = false;
                rpPrinter.Errors.Add("Parametos invalidos, El valor de los parametros es invalido "+e.ToString());
                ResponseRequest.Add(rpPrinter);
                rstthread.Set();
            }
        }
        /// <summary>
        /// Document scanner worker. Only IDENTIFY does work: init, capture from SCANNERID.ONE,
        /// deinit, then return the image as base64. Any other METHOD still adds an empty response
        /// and follows the usual release rule.
        /// </summary>
        private void DocummentAction(Object paramsx)
        {
            System.Collections.Generic.Dictionary<String, String> @params = (System.Collections.Generic.Dictionary<String, String>)paramsx;
            rpDocumment = new Response(_CurrentMachine);
            TotalErrorsDocumment = new List<string>();
            try
            {
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.IDENTIFY)
                {
                    MethodRequest = Commons.METHOD.IDENTIFY;
                    List<String> errors = new List<string>();
                    byte[] ImageAndFace = null;
                    // errors is reassigned by each out call, so its contents are copied into the
                    // total list after every step. A failed init still lets the capture run.
                    bool init = docummentScanner.init(out errors);
                    TotalErrorsDocumment.AddRange(errors);
                    ImageAndFace = docummentScanner.GetImageEnroll(Calrilix.DocummentScanner.DocummentScanner.SCANNERID.ONE, out errors);
                    // The scanner is released right after the capture, before the collected errors
                    // are checked.
                    docummentScanner.deinit();
                    TotalErrorsDocumment.AddRange(errors);
                    if (TotalErrorsDocumment.Count <= 0)
                    {
                        if (TotalErrorsDocumment.Count > 0)
                        {
                            rpDocumment.Result = false;
                            rpDocumment.Errors.AddRange(TotalErrorsFace);
                        }
                        else
                        {
                            rpDocumment.Result = true;
                            rpDocumment.ImageDocumment = Convert.ToBase64String(ImageAndFace);
                        }
                    }
                    else
                    {
                        rpDocumment.Result = false;
                        rpDocumment.Errors.AddRange(TotalErrorsDocumment);
                    }
                }
                // Scanner errors come back in the response as data; only exceptions reach the
                // catches.
                rpDocumment.DevSource = Commons.DEVICE.DOCUMMENTSCANNER;
                ResponseRequest.Add(rpDocumment);
                if (Convert.ToInt32(@params["METHOD"]) != (int)Commons.METHOD.GETDEVICES)
                {
                    Thread.Sleep(100);
                }
                if (Convert.ToBoolean(Convert.ToInt32(@params["WAIT"])) != true || Convert.ToBoolean(Convert.ToInt32(@params["WAIT_WITH_CODE"])))
                {
                    rstthread.Set();
                }
            }
            catch (ThreadAbortException)
            {
                // The request has its answer when its threads are aborted: the answer stays as it is.
            }
            catch (System.Collections.Generic.KeyNotFoundException)
            {
                rpDocumment.Result = false;
                rpDocumment.Errors.Add("Parametos invalidos, no se encontro uno o más parametros de entrada");
                ResponseRequest.Add(rpDocumment);
                rstthread.Set();
            }
            catch (Exception)
            {
                rpDocumment.Result = false;
                rpDocumment.Errors.Add("Parametos invalidos, El valor de los parametros es invalido");
                ResponseRequest.Add(rpDocumment);
                rstthread.Set();
            }
        }
        #endregion
        #region actions FACE
        /// <summary>
        /// Camera worker with three methods. IDENTIFY captures a full image and a face crop,
        /// optionally with a biometric template. GETDEVICES lists cameras. GETRESOLUTION lists the
        /// resolutions of the camera USEDEV selects.
        /// </summary>
        private void FaceAction(Object paramsx)
        {
            System.Collections.Generic.Dictionary<String, String> @params = (System.Collections.Generic.Dictionary<String, String>)paramsx;
            rpFace = new Response(_CurrentMachine);
            TotalErrorsFace = new List<string>();
            try
            {
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.IDENTIFY)
                {
                    MethodRequest = Commons.METHOD.IDENTIFY;
                    // TIMEOUT is taken as an integer from the request, and a missing key fails the
                    // whole action through the KeyNotFoundException catch.
                    ReaderFace.Timeout=Convert.ToInt32(@params["TIMEOUT"]);
                    List<String> errors = new List<string>();
                    // Both listing calls run on the same reader before the capture, and their
                    // return values are not used here.
                    ReaderFace.GetListVideoCapture();
                    byte[] image = null;
                    byte[] face = null;
                    ReaderFace.GetResolutions(Convert.ToInt32(@params["USEDEV"]));
                    // RESOLUTION is passed as an integer to the capture call. The returned array
                    // is the full image, and the face array comes back through the out parameter.
                    image = ReaderFace.Getimagenrroll(Convert.ToInt32(@params["RESOLUTION"]), out errors, out face);
                    TotalErrorsFace.AddRange(errors);
                    if (TotalErrorsFace.Count <= 0)
                    {
                        if (TotalErrorsFace.Count > 0)
                        {
                            rpFace.Result = false;
                            rpFace.Errors.AddRange(TotalErrorsFace);
                        }
                        else
                        {
                            rpFace.Result = true;
                            // Base64 of the face crop and of the full image; a null array from the
                            // reader throws here and ends in the general catch.
                            rpFace.ImageFacebs64Mini = Convert.ToBase64String(face);
                            rpFace.ImageFacebs64 = Convert.ToBase64String(image);
                            // EXTRACTTEMPLATE is read only after a clean capture: "0" skips the
                            // template and any other integer builds it.
                            if (Convert.ToBoolean(Convert.ToInt32(@params["EXTRACTTEMPLATE"])))
                            {
                                System.Collections.Generic.Dictionary<Calrilix.Neuro.Funciones.MuestraBiometrica, byte[]> fingers = new System.Collections.Generic.Dictionary<MuestraBiometrica, byte[]>();
                                fingers.Add(MuestraBiometrica.Rostro, image);
                                // The full image is passed as the Rostro sample with an empty
                                // path, so Neuro works from the bytes.
                                rpFace.Subjecttemplate = Neuro.CreaNTemplate(fingers, "");
                            }
                        }
                    }
                    else
                    {
                        rpFace.Result = false;
                        rpFace.Errors.AddRange(TotalErrorsFace);
                    }
                }
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.GETDEVICES)
                {
                    MethodRequest = Commons.METHOD.GETDEVICES;
                    List<String> errors = new List<string>();
                    // Each capture source's Id and Nombre become a Device; State is true when any
                    // camera is listed.
                    List<Calrilix.FaceReader.CaptureReaders> listdevice = ReaderFace.GetListVideoCapture();
                    bool state = false;
                    if (listdevice.Count > 0)
                    {
                        state = true;
                    }
                    List<Device> ListDev = new List<Device>();
                    foreach (var item in listdevice)
                    {
                        ListDev.Add(new Device() { Id = item.Id, Nombre = item.Nombre });
                    }
                    rpDevicesConnected.Add(new ResponseDevicesConected(_CurrentMachine) { Device = Commons.DEVICE.CAM, State = state, ListDev = ListDev });
                }
                // An empty resolution list still reports Result true, with an explanatory message
                // in Errors.
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.GETRESOLUTION)
                {
                    MethodRequest = Commons.METHOD.GETRESOLUTION;
                    List<String> errors = new List<string>();
                    List<Calrilix.FaceReader.resolutions> listdevice = new List<resolutions>();
                    ReaderFace.GetListVideoCapture();
                    listdevice = ReaderFace.GetResolutions(Convert.ToInt32(@params["USEDEV"]));
                    if (listdevice.Count > 0)
                    {
                        rpFace.Result = true;
                        rpFace.Resolutions.AddRange(listdevice);
                    }
                    else
                    {
                        rpFace.Result = true;
                        rpFace.Errors.Add("No hay resoluciones disponibles");

                    }
                }
                rpFace.DevSource = Commons.DEVICE.CAM;
                ResponseRequest.Add(rpFace);
                if (Convert.ToInt32(@params["METHOD"]) != (int)Commons.METHOD.GETDEVICES)
                {
                    Thread.Sleep(100);
                }
                if (Convert.ToBoolean(Convert.ToInt32(@params["WAIT"])) != true || Convert.ToBoolean(Convert.ToInt32(@params["WAIT_WITH_CODE"])))
                {
                    rstthread.Set();
                }
            }
            catch (ThreadAbortException)
            {
                // The request has its answer when its threads are aborted: the answer stays as it is.
            }
            catch (System.Collections.Generic.KeyNotFoundException)
            {
                rpFace.Result = false;
                rpFace.Errors.Add("Parametos invalidos, no se encontro uno o más parametros de entrada");
                ResponseRequest.Add(rpFace);
                rstthread.Set();
            }
            catch (Exception)
            {
                rpFace.Result = false;
                rpFace.Errors.Add("Parametos invalidos, El valor de los parametros es invalido");
                ResponseRequest.Add(rpFace);
                rstthread.Set();
            }
        }
        #endregion
        #region actions Voice
        /// <summary>
        /// Voice worker built like the camera worker: IDENTIFY records a sample, optionally with a
        /// template. GETDEVICES lists audio inputs, and GETRESOLUTION lists the formats of the
        /// input USEDEV selects.
        /// </summary>
        private void VoiceAction(Object paramsx)
        {
            System.Collections.Generic.Dictionary<String, String> @params = (System.Collections.Generic.Dictionary<String, String>)paramsx;
            rpVoice = new Response(_CurrentMachine);
            TotalErrorsVoice = new List<string>();
            try
            {
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.IDENTIFY)
                {
                    MethodRequest = Commons.METHOD.IDENTIFY;
                    ReaderVoice.Timeout = Convert.ToInt32(@params["TIMEOUT"]);
                    List<String> errors = new List<string>();
                    // The listings run before recording on the same reader, and their return
                    // values are not used here.
                    ReaderVoice.GetListAudioCapture();
                    byte[] image = null;
                    byte[] face = null;
                    ReaderVoice.GetResolutions(Convert.ToInt32(@params["USEDEV"]));
                    // RESOLUTION is passed as an integer index. Only the returned sample is used;
                    // the second out array is not read.
                    image = ReaderVoice.GetVoceSampleEnrroll(Convert.ToInt32(@params["RESOLUTION"]), out errors, out face);
                    TotalErrorsVoice.AddRange(errors);
                    if (TotalErrorsVoice.Count <= 0)
                    {
                        if (TotalErrorsVoice.Count > 0)
                        {
                            rpVoice.Result = false;
                            rpVoice.Errors.AddRange(TotalErrorsVoice);
                        }
                        else
                        {
                            rpVoice.Result = true;
                            rpVoice.SampleVoicebs64 = Convert.ToBase64String(image);
                            if (Convert.ToBoolean(Convert.ToInt32(@params["EXTRACTTEMPLATE"])))
                            {
                                System.Collections.Generic.Dictionary<Calrilix.Neuro.Funciones.MuestraBiometrica, byte[]> fingers = new System.Collections.Generic.Dictionary<MuestraBiometrica, byte[]>();
                                // The recorded bytes are passed as the Voice sample with an empty
                                // path.
                                fingers.Add(MuestraBiometrica.Voice, image);
                                rpVoice.Subjecttemplate = Neuro.CreaNTemplate(fingers, "");
                            }
                        }
                    }
                    else
                    {
                        rpVoice.Result = false;
                        rpVoice.Errors.AddRange(TotalErrorsVoice);
                    }
                }
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.GETDEVICES)
                {
                    MethodRequest = Commons.METHOD.GETDEVICES;
                    List<String> errors = new List<string>();
                    List<Norratix.VoiceReader.CaptureReadersvoice> listdevice = ReaderVoice.GetListAudioCapture();
                    bool state = false;
                    if (listdevice.Count > 0)
                    {
                        state = true;
                    }
                    List<Device> ListDev = new List<Device>();
                    foreach (var item in listdevice)
                    {
                        ListDev.Add(new Device() { Id = item.Id, Nombre = item.Nombre });
                    }
                    rpDevicesConnected.Add(new ResponseDevicesConected(_CurrentMachine) { Device = Commons.DEVICE.VOICE, State = state, ListDev = ListDev });
                }
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.GETRESOLUTION)
                {
                    MethodRequest = Commons.METHOD.GETRESOLUTION;
                    List<String> errors = new List<string>();
                    List<Norratix.VoiceReader.resolutionsvoice> listdevice = new List<resolutionsvoice>();
                    ReaderVoice.GetListAudioCapture();
                    // Each voice format is copied into a camera resolutions object, because the
                    // response's Resolutions list holds that type. An empty list still sets Result
                    // true with a message.
                    listdevice = ReaderVoice.GetResolutions(Convert.ToInt32(@params["USEDEV"]));
                    if (listdevice.Count > 0)
                    {
                        rpVoice.Result = true;
                        foreach (var item in listdevice)
                        {
                            rpVoice.Resolutions.Add(new Calrilix.FaceReader.resolutions { Id = item.Id, Nombre = item.Nombre });
                        }
                        
                    }
                    else
                    {
                        rpVoice.Result = true;
                        rpVoice.Errors.Add("No hay resoluciones disponibles");

                    }
                }
                rpVoice.DevSource = Commons.DEVICE.VOICE;
                ResponseRequest.Add(rpVoice);
                if (Convert.ToInt32(@params["METHOD"]) != (int)Commons.METHOD.GETDEVICES)
                {
                    Thread.Sleep(100);
                }
                if (Convert.ToBoolean(Convert.ToInt32(@params["WAIT"])) != true || Convert.ToBoolean(Convert.ToInt32(@params["WAIT_WITH_CODE"])))
                {
                    rstthread.Set();
                }
            }
            catch (ThreadAbortException)
            {
                // The request has its answer when its threads are aborted: the answer stays as it is.
            }
            catch (System.Collections.Generic.KeyNotFoundException)
            {
                rpVoice.Result = false;
                rpVoice.Errors.Add("Parametos invalidos, no se encontro uno o más parametros de entrada");
                ResponseRequest.Add(rpVoice);
                rstthread.Set();
            }
            catch (Exception)
            {
                rpVoice.Result = false;
                rpVoice.Errors.Add("Parametos invalidos, El valor de los parametros es invalido");
                ResponseRequest.Add(rpVoice);
                rstthread.Set();
            }
        }
        #endregion

        #region File
        /// <summary>
        /// Builds a template from an image file under the PathMasiveData folder. RUTA names the
        /// file relative to that folder. A path that resolves outside it is refused, and work is
        /// done only when EXTRACTTEMPLATE is on.
        /// </summary>
        public void FileAction(Object paramsx)
        {
            System.Collections.Generic.Dictionary<String, String> @params = (System.Collections.Generic.Dictionary<String, String>)paramsx;
            rpFile = new Response(_CurrentMachine);
            TotalErrorsFile = new List<string>();
            try
            {
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.IDENTIFY)
                {
                    MethodRequest = Commons.METHOD.IDENTIFY;
                    List<String> errors = new List<string>();
                    byte[] template = null;
                    // Plain concatenation with no separator added, so RUTA usually starts with
                    // one. For example, C:\data plus \a.bmp gives C:\data\a.bmp.
                    String PathCARPETAPRINCIPAL = ConfigurationManager.AppSettings["PathMasiveData"] + @params["RUTA"];
                    // C:\data plus \..\b.bmp resolves to C:\b.bmp, which lies outside C:\data\, so
                    // the request gets "Ruta no valida".
                    if (!IsInsideFolder(ConfigurationManager.AppSettings["PathMasiveData"], PathCARPETAPRINCIPAL))
                    {
                        TotalErrorsFile.Add("Ruta no valida");
                    }
                    if (TotalErrorsFile.Count <= 0)
                    {
                        if (TotalErrorsFile.Count > 0)
                        {
                            rpFile.Result = false;
                            rpFile.Errors.AddRange(TotalErrorsFile);
                        }
                        else
                        {
                            // With EXTRACTTEMPLATE at 0, neither Result nor any image is set; the
                            // response is added as it stands.
                            if (Convert.ToBoolean(Convert.ToInt32(@params["EXTRACTTEMPLATE"])))
                            {
                               
                                try
                                {
                                    // The extension test is case-sensitive, so a.BMP takes the
                                    // face branch.
                                    if (@params["RUTA"].Contains(".bmp"))
                                    {
                                        Dictionary<MuestraBiometrica, byte[]> fingers = new Dictionary<MuestraBiometrica, byte[]>();
                                        // No bytes are passed, and Neuro receives the file path
                                        // instead. The template is labelled as an unknown finger,
                                        // and the file image is returned in ImageFingerbs64.
                                        fingers.Add(MuestraBiometrica.Dedo_UNK, template);
                                        rpFile.Subjecttemplate = Neuro.CreaNTemplate(fingers, PathCARPETAPRINCIPAL);
                                        rpFile.Result = true;
                                        rpFile.ImageFingerbs64.Add(new Dedo(MuestraBiometrica.Dedo_UNK.ToString(), Convert.ToBase64String(Neuro.ObtenerImagen(PathCARPETAPRINCIPAL))));
                                    }
                                    else
                                    {
                                        Dictionary<MuestraBiometrica, byte[]> fingers = new Dictionary<MuestraBiometrica, byte[]>();
                                        fingers.Add(MuestraBiometrica.Rostro, template);
                                        rpFile.Subjecttemplate = Neuro.CreaNTemplate(fingers, PathCARPETAPRINCIPAL);
                                        rpFile.Result = true;
                                        rpFile.ImageFacebs64 = Convert.ToBase64String(Neuro.ObtenerImagen(PathCARPETAPRINCIPAL));
                                    }
                                }
                                catch(System.Exception e)
                                {
                                    rpFile.Result = false;
                                    Console.WriteLine(e.ToString());
                                    rpFile.Errors.Add("Error de extracción; Imágen no valida");
                                }
                            }
                        }
                    }
                    else
                    {
                        rpFile.Result = false;
                        rpFile.Errors.AddRange(TotalErrorsFile);
                    }
                }
                rpFile.DevSource = Commons.DEVICE.FILE;
                ResponseRequest.Add(rpFile);
                if (Convert.ToInt32(@params["METHOD"]) != (int)Commons.METHOD.GETDEVICES)
                {
                    Thread.Sleep(100);
                }
                if (Convert.ToBoolean(Convert.ToInt32(@params["WAIT"])) != true || Convert.ToBoolean(Convert.ToInt32(@params["WAIT_WITH_CODE"])))
                {
                    rstthread.Set();
                }
            }
            catch (ThreadAbortException)
            {
                // The request has its answer when its threads are aborted: the answer stays as it is.
            }
            catch (System.Collections.Generic.KeyNotFoundException)
            {
                rpFile.Result = false;
                rpFile.Errors.Add("Parametos invalidos, no se encontro uno o más parametros de entrada");
                ResponseRequest.Add(rpFile);
                rstthread.Set();
            }
            catch (Exception)
            {
                rpFile.Result = false;
                rpFile.Errors.Add("Parametos invalidos, El valor de los parametros es invalido");
                ResponseRequest.Add(rpFile);
                rstthread.Set();
            }
        }
        #endregion
        #region Actions Finger
        /// <summary>
        /// Serializes any object with JavaScriptSerializer into a JSON string. Both
        /// ProcessRequest's reply and the escaping around it rely on this output.
        /// </summary>
        public static string GetStringResponse(System.Object ObjectS)
        {
            System.Web.Script.Serialization.JavaScriptSerializer serializer
                                   = new System.Web.Script.Serialization.JavaScriptSerializer();
            // Raised to the maximum because the default limit, about two million characters, is
            // exceeded by base64 images and makes Serialize throw.
            serializer.MaxJsonLength = Int32.MaxValue;
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            serializer.Serialize(ObjectS, sb);
            return sb.ToString();
        }
        /// <summary>
        /// Fingerprint worker. USEDEV picks the reader family, and each family supports its own set
        /// of METHOD values. An unmatched USEDEV adds no response and sets nothing, so the request
        /// ends through the monitor once this thread returns.
        /// </summary>
        private void fingerAction(Object paramsx)
        {
            System.Collections.Generic.Dictionary<String, String> @params = (System.Collections.Generic.Dictionary<String, String>)paramsx;
            rpFinger = new Response(_CurrentMachine);
            TotalErrorsFinger = new List<string>();
            try
            {
                List<String> errors = new List<string>();
                // A non-numeric USEDEV throws FormatException, which ends in the general catch
                // below.
                switch ((Commons.FINGER_DEV)Convert.ToInt32(@params["USEDEV"]))
                {
                    // TORVINIX supports ENROLL, VERIFY, IDENTIFY and GETDEVICES. Each capture path
                    // runs init for its operation, captures, then calls Uinit. Uinit is skipped
                    // when init already reported errors.
                    case Commons.FINGER_DEV.TORVINIX:
                        if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.ENROLL)
                        {
                            MethodRequest = Commons.METHOD.ENROLL;
                            ReaderFingerS.TimeOut = Convert.ToInt32(@params["TIMEOUT"]);
                            errors = new List<string>();
                            ReaderFingerS.init(out errors, Operation.GetTemplateEx);
                            TotalErrorsFinger.AddRange(errors);
                            byte[] image = null;
                            float quality = 0;
                            if (TotalErrorsFinger.Count <= 0)
                            {
                                // IMGFINGERFORMAT is cast to the reader's image format enum.
                                // Errors from the capture and from Uinit are both collected before
                                // the result is decided.
                                byte[] template = ReaderFingerS.GetenrollTemplateEx(3, out errors, out image, out quality, (ImageFormatTorvinix)Convert.ToInt32(@params["IMGFINGERFORMAT"]));
                                TotalErrorsFinger.AddRange(errors);
                                ReaderFingerS.Uinit(out errors);
                                TotalErrorsFinger.AddRange(errors);
                                if (TotalErrorsFinger.Count > 0)
                                {
                                    rpFinger.Result = false;
                                    rpFinger.Errors.AddRange(TotalErrorsFinger);
                                }
                                else
                                {
                                    rpFinger.Result = true;
                                    rpFinger.QualityFinger = quality;
                                    rpFinger.FingerTemplate = Convert.ToBase64String(template);
                                    // The template is returned even when no image came back. The
                                    // image and the optional Neuro template are added only when
                                    // image holds data.
                                    if (image != null)
                                    {
                                        rpFinger.ImageFingerbs64.Add(new Dedo(MuestraBiometrica.Dedo_UNK.ToString(), Convert.ToBase64String(image)));
                                        if (Convert.ToBoolean(Convert.ToInt32(@params["EXTRACTTEMPLATE"])))
                                        {
                                            Dictionary<MuestraBiometrica, byte[]> fingers = new Dictionary<MuestraBiometrica, byte[]>();
                                            // This path labels the Neuro sample as Dedo_IAN, while
                                            // the returned image is labelled Dedo_UNK.
                                            fingers.Add(MuestraBiometrica.Dedo_IAN, image);
                                            rpFinger.Subjecttemplate = Neuro.CreaNTemplate(fingers, "");
                                        }
                                     
                                    }
                                }
                            }
                            else
                            {
                                rpFinger.Result = false;
                                rpFinger.Errors.AddRange(TotalErrorsFinger);
                            }
                        }
                        else if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.VERIFY)
                        {
                            MethodRequest = Commons.METHOD.VERIFY;
                            errors = new List<string>();
                            ReaderFingerS.TimeOut = Convert.ToInt32(@params["TIMEOUT"]);
                            ReaderFingerS.init(out errors, Operation.Verify);
                            TotalErrorsFinger.AddRange(errors);
                            if (TotalErrorsFinger.Count <= 0)
                            {
                                byte[] image = null;
                                float quality = -1;
                                byte[] template =ReaderFingerS.GetenrollTemplate(out errors, out image, out quality, (ImageFormatTorvinix)Convert.ToInt32(@params["IMGFINGERFORMAT"]));
                                TotalErrorsFinger.AddRange(errors);
                                // FINGERTEMPLATE is decoded by Response.GetByteTmp and compared
                                // with the template just captured. The comparison becomes Result
                                // only when no step reported an error.
                                bool result = ReaderFingerS.Verification(Response.GetByteTmp(@params["FINGERTEMPLATE"]),template, out errors);
                                TotalErrorsFinger.AddRange(errors);
                                ReaderFingerS.Uinit(out errors);
                                TotalErrorsFinger.AddRange(errors);
                                if (TotalErrorsFinger.Count > 0)
                                {
                                    rpFinger.Result = false;
                                    rpFinger.Errors.AddRange(TotalErrorsFinger);
                                }
                                else
                                {
                                    rpFinger.Result = result;
                                }
                            }
                            else
                            {
                                rpFinger.Result = false;
                                rpFinger.Errors.AddRange(TotalErrorsFinger);
                            }
                        }
                        else if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.IDENTIFY)
                        {
                            MethodRequest = Commons.METHOD.IDENTIFY;
                            errors = new List<string>();
                            ReaderFingerS.TimeOut = Convert.ToInt32(@params["TIMEOUT"]);
                            ReaderFingerS.init(out errors, Operation.Indentify);
                            TotalErrorsFinger.AddRange(errors);
                            if (TotalErrorsFinger.Count <= 0)
                            {
                                byte[] image = null;
                                float quality = -1;
                                // The template captured here is not returned. FingerTemplate stays
                                // empty unless extraction rebuilds one from the image.
                                byte[] template = ReaderFingerS.GetenrollTemplate(out errors, out image, out quality, (ImageFormatTorvinix)Convert.ToInt32(@params["IMGFINGERFORMAT"]));
                                TotalErrorsFinger.AddRange(errors);
                                ReaderFingerS.Uinit(out errors);
                                TotalErrorsFinger.AddRange(errors);
                                if (TotalErrorsFinger.Count > 0)
                                {
                                    rpFinger.Result = false;
                                    rpFinger.Errors.AddRange(TotalErrorsFinger);
                                }
                                else
                                {
                                    rpFinger.Result = true;
                                    rpFinger.QualityFinger = quality;
                                    rpFinger.FingerTemplate = "";
                                    if (image != null)
                                    {
                                        rpFinger.ImageFingerbs64.Add(new Dedo(MuestraBiometrica.Dedo_UNK.ToString(), Convert.ToBase64String(image)));
                                        if (Convert.ToBoolean(Convert.ToInt32(@params["EXTRACTTEMPLATE"])))
                                        {
                                            Dictionary<MuestraBiometrica, byte[]> fingers = new Dictionary<MuestraBiometrica, byte[]>();
                                            fingers.Add(MuestraBiometrica.Dedo_UNK, image);
                                            // TEMPLATELIB picks the extractor. A value matching
                                            // neither case leaves FingerTemplate empty while
                                            // Result stays true.
                                            switch ((Commons.TEMPLATE_LIB)Convert.ToInt32(@params["TEMPLATELIB"]))
                                            {
                                                case Commons.TEMPLATE_LIB.NEURO:
                                                    rpFinger.FingerTemplate = Neuro.CreaNTemplate(fingers, "");
                                                    break;
                                                case Commons.TEMPLATE_LIB.MFPRO:
                                                    // The raw bytes are decoded into a Bitmap for the MF
                                                    // enroll. GetTemplate returns "33" together with an
                                                    // error, or null after an exception. Both end as a
                                                    // failed result below.
                                                    System.Drawing.Image fingerImage = FromByteToBitmap(image);
                                                    rpFinger.FingerTemplate = GetTemplate(fingerImage, out errors);
                                                    TotalErrorsFinger.AddRange(errors);
                                                    if (TotalErrorsFinger.Count > 0)
                                                    {
                                                        rpFinger.Result = false;
                                                        rpFinger.Errors.AddRange(TotalErrorsFinger);
                                                    }
                                                    if (rpFinger.FingerTemplate == null)
                                                    {
                                                        rpFinger.Result = false;
                                                    }
                                                    break;
                                            }

                                        }
                                    }
                                }
                            }
                            else
                            {
                                rpFinger.Result = false;
                                rpFinger.Errors.AddRange(TotalErrorsFinger);
                            }
                        }
                        else if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.GETDEVICES)
                        {
                            MethodRequest = Commons.METHOD.GETDEVICES;
                            // getScaner's bool becomes the connected state; no device list is
                            // attached for this reader family.
                            bool state = ReaderFingerS.getScaner();
                            rpDevicesConnected.Add(new ResponseDevicesConected(_CurrentMachine) { Device = Commons.DEVICE.FINGERREAD, State = state });
                        }
                        // Common ending for every TORVINIX method. Captures wait 1000 ms instead
                        // of the 100 ms used by other devices before the release test.
                        rpFinger.DevSource = Commons.DEVICE.FINGERREAD;
                        ResponseRequest.Add(rpFinger);
                        if (Convert.ToInt32(@params["METHOD"]) != (int)Commons.METHOD.GETDEVICES)
                        {
                            Thread.Sleep(1000);
                        }
                        if (Convert.ToBoolean(Convert.ToInt32(@params["WAIT"])) != true || Convert.ToBoolean(Convert.ToInt32(@params["WAIT_WITH_CODE"])))
                        {
                            rstthread.Set();
                        }
                        break;
                    case Commons.FINGER_DEV.FUTRONIC:
                        // The timeout is applied before the connection check, so it is set even
                        // when no reader is present.
                        ReaderFingerF.timeout = Convert.ToInt32(@params["TIMEOUT"]);
                        if (ReaderFingerF.DeviceConnected==true)
                        {
                            #region Futronic
                            if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.GETDEVICES)
                            {
                                MethodRequest = Commons.METHOD.GETDEVICES;
                                bool state = true;
                                rpDevicesConnected.Add(new ResponseDevicesConected(_CurrentMachine) { Device = Commons.DEVICE.FINGERREAD, State = state });
                            }
                            else
                            {
                                MethodRequest = Commons.METHOD.IDENTIFY;
                                byte[] image = ReaderFingerF.GetImageEnrroll(out errors);
                                TotalErrorsFinger.AddRange(errors);
                                if (TotalErrorsFinger.Count > 0)
                                {
                                    rpFinger.Result = false;
                                    rpFinger.Errors.AddRange(TotalErrorsFinger);
                                }
                                else
                                {
                                    rpFinger.Result = true;
                                    rpFinger.QualityFinger = 0;
                                    rpFinger.FingerTemplate = "";
                                    if (image != null)
                                    {
                                        rpFinger.ImageFingerbs64.Add(new Dedo(MuestraBiometrica.Dedo_UNK.ToString(), Convert.ToBase64String(image)));
                                        if (Convert.ToBoolean(Convert.ToInt32(@params["EXTRACTTEMPLATE"])))
                                        {
                                            // Here the Neuro template goes into Subjecttemplate,
                                            // while the TORVINIX IDENTIFY path stores it in
                                            // FingerTemplate.
                                            switch ((Commons.TEMPLATE_LIB)Convert.ToInt32(@params["TEMPLATELIB"]))
                                            {
                                                case Commons.TEMPLATE_LIB.NEURO:
                                                    Dictionary<MuestraBiometrica, byte[]> fingers = new Dictionary<MuestraBiometrica, byte[]>();
                                                    fingers.Add(MuestraBiometrica.Dedo_IAN, image);
                                                    rpFinger.Subjecttemplate = Neuro.CreaNTemplate(fingers, "");
                                                    break;
                                                case Commons.TEMPLATE_LIB.MFPRO:
                                                    System.Drawing.Image fingerImage = FromByteToBitmap(image);
                                                    rpFinger.FingerTemplate = GetTemplate(fingerImage, out errors);
                                                    TotalErrorsFinger.AddRange(errors);
                                                    if (TotalErrorsFinger.Count > 0)
                                                    {
                                                        rpFinger.Result = false;
                                                        rpFinger.Errors.AddRange(TotalErrorsFinger);
                                                    }
                                                    if (rpFinger.FingerTemplate == null)
                                                    {
                                                        rpFinger.Result = false;
                                                    }
                                                    break;
                                            }
                                        }
                                    }
                                }

                                // Only the capture path adds the finger response. The GETDEVICES
                                // path adds only its device entry.
                                rpFinger.DevSource = Commons.DEVICE.FINGERREAD;
                                ResponseRequest.Add(rpFinger);
                            }
                            if (Convert.ToInt32(@params["METHOD"]) != (int)Commons.METHOD.GETDEVICES)
                            {
                                Thread.Sleep(1000);
                            }
                            if (Convert.ToBoolean(Convert.ToInt32(@params["WAIT"])) != true || Convert.ToBoolean(Convert.ToInt32(@params["WAIT_WITH_CODE"])))
                            {
                                rstthread.Set();
                            }
                            #endregion
                        }
                        else
                        {
                            // No reader: a check says so, a capture gives the error, as the other readers do.
                            MethodRequest = Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.GETDEVICES ? Commons.METHOD.GETDEVICES : Commons.METHOD.IDENTIFY;
                            rpDevicesConnected.Add(new ResponseDevicesConected(_CurrentMachine) { Device = Commons.DEVICE.FINGERREAD, State = false });
                            rpFinger.Result = false;
                            rpFinger.Errors.Add("No se encontró ningun dispositivo de captura de huella Conectado");
                            ResponseRequest.Add(rpFinger);
                            rstthread.Set();
                        }
                        break;
                    case Commons.FINGER_DEV.SECUGEN:
                        {
                            MethodRequest = Commons.METHOD.IDENTIFY;
                            Calrilix.FingerReader.Secugen.SecugenReader secugen = new Calrilix.FingerReader.Secugen.SecugenReader();
                            secugen.TimeOut = Convert.ToInt32(@params["TIMEOUT"]);
                            secugen.init();
                            byte[] image;
                            int quality;
                            byte[] template = secugen.GetImageEnroll(out errors, out image, out quality);
                            secugen.uinit();
                            TotalErrorsFinger.AddRange(errors);
                            if (TotalErrorsFinger.Count > 0)
                            {
                                rpFinger.Result = false;
                                rpFinger.Errors.AddRange(TotalErrorsFinger);
                            }
                            else
                            {
                                rpFinger.Result = true;
                                rpFinger.QualityFinger = quality;
                                // A null image or template throws ArgumentNullException here,
                                // which ends in the general catch.
                                rpFinger.ImageFingerbs64.Add(new Dedo(MuestraBiometrica.Dedo_UNK.ToString(), Convert.ToBase64String(image)));
                                rpFinger.FingerTemplate = Convert.ToBase64String(template);
                            }
                            rpFinger.DevSource = Commons.DEVICE.FINGERREAD;
                            ResponseRequest.Add(rpFinger);
                            if (Convert.ToBoolean(Convert.ToInt32(@params["WAIT"])) != true || Convert.ToBoolean(Convert.ToInt32(@params["WAIT_WITH_CODE"])))
                            {
                                rstthread.Set();
                            }
                        }
                        break;
                    // M34X4X2 lists scanners for GETDEVICES and captures for any other method. For
                    // GETDEVICES, State is true when a first scanner is found.
                    case Commons.FINGER_DEV.M34X4X2:
                        if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.GETDEVICES)
                        {
                            MethodRequest = Commons.METHOD.GETDEVICES;
                            ReaderFingerM3.getScaners(out errors);
                            Calrilix.FingerM34x4x2.scanner device = ReaderFingerM3.getFirstScaner();
                            bool state = false;
                            if (device != null)
                            {
                                state = true;
                            }
                            rpDevicesConnected.Add(new ResponseDevicesConected(_CurrentMachine) { Device = Commons.DEVICE.FINGERREAD, State = state });
                        }
                        else
                        {
                            Dictionary<TipoMuestra, byte[]> imagesh = new Dictionary<TipoMuestra, byte[]>();
                            byte[][] images;
                            // Without extraction one capture is taken; with extraction three are
                            // taken, so the fingers can be split later.
                            if (Convert.ToBoolean(Convert.ToInt32(@params["EXTRACTTEMPLATE"])) == false)
                            {
                                images = new byte[1][];
                            }
                            else
                            {
                                images = new byte[3][];
                            }
                            MethodRequest = Commons.METHOD.IDENTIFY;
                            errors = new List<string>();
                            ReaderFingerM3.timeout = Convert.ToInt32(@params["TIMEOUT"]);
                            ReaderFingerM3.getScaners(out errors);
                            TotalErrorsFinger.AddRange(errors);
                            Calrilix.FingerM34x4x2.scanner device = ReaderFingerM3.getFirstScaner();
                            ReaderFingerM3.init(device, out errors);
                            TotalErrorsFinger.AddRange(errors);
                            int NFinger = 4;
                            int ImageType = 0;
                            if (TotalErrorsFinger.Count <= 0)
                            {
                                // Without extraction, NFINGER and IMAGETYPE come from the request.
                                // With extraction, ImageType follows i and NFinger drops from 4 to
                                // 2 at the last pass. So i=0 captures type 0 with 4 fingers, i=1
                                // type 1 with 4, and i=2 type 2 with 2.
                                for (int i = 0; i < images.Length; i++)
                                {
                                    byte[] image = null;
                                    float quality = -1;
                                    if (Convert.ToBoolean(Convert.ToInt32(@params["EXTRACTTEMPLATE"])) == false)
                                    {
                                        NFinger = Convert.ToInt32(@params["NFINGER"]);
                                        ImageType = Convert.ToInt32(@params["IMAGETYPE"]);
                                    }
                                    else
                                    {
                                        ImageType = i;
                                        if (i > 1)
                                        {
                                            NFinger = 2;
                                        }
                                    }
                                    image = ReaderFingerM3.GetImageEnroll(device, (Calrilix.FingerM34x4x2.Commons.TypeImage)ImageType, NFinger, out errors);
                                    TotalErrorsFinger.AddRange(errors);
                                    // The capture is aborted on the scanner after every image, and
                                    // its errors are collected too.
                                    ReaderFingerM3.abort(device, out errors);
                                    TotalErrorsFinger.AddRange(errors);
                                    images[i] = image;
                                    // Keys come from ImageType. One pass, or three distinct values
                                    // of i, means Add never meets a duplicate key.
                                    imagesh.Add((Calrilix.Neuro.Funciones.TipoMuestra)ImageType, image);
                                }
                                if (TotalErrorsFinger.Count > 0)
                                {
                                    rpFinger.Result = false;
                                    rpFinger.Errors.AddRange(TotalErrorsFinger);
                                }
                                else
                                {
                                    rpFinger.Result = true;
                                    if (Convert.ToBoolean(Convert.ToInt32(@params["EXTRACTTEMPLATE"])))
                                    {
                                        System.Collections.Generic.Dictionary<Calrilix.Neuro.Funciones.MuestraBiometrica, string> fingerImages = new System.Collections.Generic.Dictionary<Calrilix.Neuro.Funciones.MuestraBiometrica, string>();
                                        // Neuro splits the captured images into a subject template
                                        // and one base64 image per finger. Each finger image is
                                        // returned under its finger name.
                                        rpFinger.Subjecttemplate = Neuro.SplitFingers(imagesh, out fingerImages);
                                        foreach (var item in fingerImages)
                                        {
                                            rpFinger.ImageFingerbs64.Add(new Dedo(item.Key.ToString(), item.Value));
                                        }
                                    }
                                }
                            }
                            else
                            {
                                rpFinger.Result = false;
                                rpFinger.Errors.AddRange(TotalErrorsFinger);
                            }
                            rpFinger.DevSource = Commons.DEVICE.FINGERREAD;
                            ResponseRequest.Add(rpFinger);
                        }

                        // Common ending for both M34X4X2 methods; captures pause 1000 ms before
                        // the release test.
                        if (Convert.ToInt32(@params["METHOD"]) != (int)Commons.METHOD.GETDEVICES)
                        {
                            Thread.Sleep(1000);
                        }
                        if (Convert.ToBoolean(Convert.ToInt32(@params["WAIT"])) != true || Convert.ToBoolean(Convert.ToInt32(@params["WAIT_WITH_CODE"])))
                        {
                            rstthread.Set();
                        }
                        break;



                }

            }
            catch (ThreadAbortException)
            {
                // The request has its answer when its threads are aborted: the answer stays as it is.
            }
            catch (System.Collections.Generic.KeyNotFoundException e)
            {
                rpFinger.Result = false;
                rpFinger.Errors.Add("Parametos invalidos, no se encontro uno o más parametros de entrada");
                Console.WriteLine(e.ToString());
                ResponseRequest.Add(rpFinger);
                rstthread.Set();
            }
            catch (Exception e)
            {
                rpFinger.Result = false;
                rpFinger.Errors.Add("Parametos invalidos, El valor de los parametros es invalido ");
                Console.WriteLine(e.ToString());
                ResponseRequest.Add(rpFinger);
                rstthread.Set();
            }
        }
        #endregion

        #region Iris
        /// <summary>
        /// Iris worker. ENROLL and IDENTIFY capture templates and images for the eyes EYESUBTYPE
        /// selects. VERIFY compares a capture with IRISTEMPLATE, and GETDEVICES reports whether a
        /// scanner answers. Quality values are gathered into a list declared outside the try.
        /// </summary>
        private void IrisAction(Object paramsx)
        {
            System.Collections.Generic.Dictionary<String, String> @params = (System.Collections.Generic.Dictionary<String, String>)paramsx;
            rpIris = new Response(_CurrentMachine);
            TotalErrorsIris = new List<string>();
            List<float> quality = new List<float>();
            try
            {
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.ENROLL || Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.IDENTIFY)
                {
                    // Both capture methods are recorded as ENROLL, which affects only the reply's
                    // payload choice.
                    MethodRequest = Commons.METHOD.ENROLL;
                    ReaderIris.TimeOut= Convert.ToInt32(@params["TIMEOUT"]);
                    List<String> errors = new List<string>();
                    ReaderIris.init(out errors);
                    TotalErrorsIris.AddRange(errors);
                    List<byte[]> images = null;

                    if (TotalErrorsIris.Count <= 0)
                    {
                        // Returns templates, with images and quality values through the out
                        // parameters. DetenerCaptura then stops the capture whatever the result.
                        List<byte[]> files = ReaderIris.GetenrollTemplate(Convert.ToInt32(@params["EYESUBTYPE"]), out errors, out images, out quality);
                        TotalErrorsIris.AddRange(errors);
                        ReaderIris.DetenerCaptura(out errors);
                        TotalErrorsIris.AddRange(errors);
                        if (TotalErrorsIris.Count > 0)
                        {
                            rpIris.Result = false;
                            rpIris.Errors.AddRange(TotalErrorsIris);
                        }
                        else
                        {
                            rpIris.Result = true;
                            // Every quality value the reader returned is copied into the response
                            // in order.
                            foreach (float item in quality)
                            {
                                bool isq=true;
                                rpIris.QualityIris.Add(item);
                            }
                            int I = 0;
                            // Position 0 fills the right-eye field and position 1 the left-eye
                            // field; later positions are ignored. [R, null] gives a right template
                            // and a null left one.
                            foreach (byte[] item in files)
                            {
                                if (I == 1)
                                {
                                    if (item != null)
                                    {
                                        rpIris.IrisLeftTemplatebs64 = Convert.ToBase64String(item);
                                    }
                                    else
                                    {
                                        rpIris.IrisLeftTemplatebs64 = null;
                                    }
                                }
                                else if (I == 0)
                                {
                                    if (item != null)
                                    {
                                        rpIris.IrisRigthTemplatebs64 = Convert.ToBase64String(item);
                                    }
                                    else
                                    {
                                        rpIris.IrisRigthTemplatebs64 = null;
                                    }
                                }
                                I++;
                            }
                            I = 0;
                            // Images follow the same positions as the templates: 0 is the right
                            // eye and 1 the left.
                            foreach (byte[] item in images)
                            {

                                if (I == 1)
                                {
                                    if (item != null)
                                    {
                                        rpIris.ImageLeftIrisbs64 = Convert.ToBase64String(item);
                                    }
                                    else
                                    {
                                        rpIris.ImageLeftIrisbs64 = null;
                                    }
                                }
                                else if (I == 0)
                                {
                                    if (item != null)
                                    {
                                        rpIris.ImageRigthIrisbs64 = Convert.ToBase64String(item);
                                    }
                                    else
                                    {
                                        rpIris.ImageRigthIrisbs64 = null;
                                    }
                                }
                                I++;
                            }
                        }
                    }
                    else
                    {
                        rpIris.Result = false;
                        rpIris.Errors.AddRange(TotalErrorsIris);
                    }
                }
                else if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.VERIFY)
                {
                    MethodRequest = Commons.METHOD.VERIFY;
                    ReaderIris.TimeOut = Convert.ToInt32(@params["TIMEOUT"]);
                    List<String> errors = new List<string>();
                    ReaderIris.init(out errors);
                    TotalErrorsIris.AddRange(errors);
                    if (TotalErrorsIris.Count <= 0)
                    {
                        // IRISTEMPLATE is decoded by Response.GetByteTmp. The verification result
                        // is kept in Result unless the check below finds errors.
                        bool result = ReaderIris.Verification(Convert.ToInt32(@params["EYESUBTYPE"]), Response.GetByteTmp(@params["IRISTEMPLATE"]), out errors,out quality);
                        TotalErrorsIris.AddRange(errors);
                        ReaderIris.DetenerCaptura(out errors);
                        TotalErrorsIris.AddRange(errors);
                        rpIris.Result = result;
                        if (errors.Count > 0)
                        {
                            rpIris.Result = false;
                            rpIris.Errors.AddRange(TotalErrorsIris);
                        }
                    }
                    else
                    {
                        rpIris.Result = false;
                        rpIris.Errors.AddRange(TotalErrorsIris);
                    }
                }
                else if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.GETDEVICES)
                {
                    MethodRequest = Commons.METHOD.GETDEVICES;
                    List<String> errors = new List<string>();
                    // The returned bool becomes the connected state; errors from this call are not
                    // reported.
                    bool state = ReaderIris.GetScaner(out errors);
                    rpDevicesConnected.Add(new ResponseDevicesConected(_CurrentMachine) { Device = Commons.DEVICE.IRISREAD, State = state });
                }
                // Set and added for every method, including GETDEVICES, whose reply comes from the
                // device list instead.
                rpIris.DevSource = Commons.DEVICE.IRISREAD;

                ResponseRequest.Add(rpIris);

                if (Convert.ToInt32(@params["METHOD"]) != (int)Commons.METHOD.GETDEVICES)
                {
                    Thread.Sleep(100);
                }
                if (Convert.ToBoolean(Convert.ToInt32(@params["WAIT"])) != true || Convert.ToBoolean(Convert.ToInt32(@params["WAIT_WITH_CODE"])))
                {
                    rstthread.Set();
                }

            }
            catch (ThreadAbortException)
            {
                // The request has its answer when its threads are aborted: the answer stays as it is.
            }
            catch (System.Collections.Generic.KeyNotFoundException )
            {
                rpIris.Result = false;
                rpIris.Errors.Add("Parametos invalidos, no se encontro uno o más parametros de entrada");
                ResponseRequest.Add(rpIris);
                rstthread.Set();
            }
            catch (Exception )
            {
                rpIris.Result = false;
                rpIris.Errors.Add("Parametos invalidos, El valor de los parametros es invalido");
                ResponseRequest.Add(rpIris);
                rstthread.Set();
            }
        }

        #endregion
        #region codeBar
        /// <summary>
        /// Barcode worker. GETDEVICES reports whether the reader is present. Any other method reads
        /// an identity within TIMEOUT and returns it as the Identity of the response.
        /// </summary>
        private void CodeBarAction(Object paramsx)
        {
            System.Collections.Generic.Dictionary<String, String> @params = (System.Collections.Generic.Dictionary<String, String>)paramsx;
            TotalErrorsCodebar = new List<string>();
            rpCodebar = new Response(_CurrentMachine);
            try
            {

                // The GETDEVICES path adds no entry to ResponseRequest, only to the device list.
                if (Convert.ToInt32(@params["METHOD"]) == (int)Commons.METHOD.GETDEVICES)
                {
                    MethodRequest = Commons.METHOD.GETDEVICES;
                    bool state = ReaderCodeBar.getdev();
                    rpDevicesConnected.Add(new ResponseDevicesConected(_CurrentMachine) { Device = Commons.DEVICE.CODEBARREAD, State = state });
                }
                else
                {
                    MethodRequest = Commons.METHOD.IDENTIFY;
                    List<String> errors = new List<string>();
                    ReaderCodeBar.timeout= Convert.ToInt32(@params["TIMEOUT"]);
                    Person person = ReaderCodeBar.Getidentity(out errors);
                    TotalErrorsCodebar.AddRange(errors);

                    // A returned Person means success. A null Person fails the result with
                    // whatever errors the reader gave.
                    if (person != null)
                    {
                        rpCodebar.Result = true;
                        rpCodebar.Identity = person;
                    }
                    else
                    {
                        rpCodebar.Result = false;
                        rpCodebar.Errors.AddRange(TotalErrorsCodebar);
                    }
                    ResponseRequest.Add(rpCodebar);
                }
                rpCodebar.DevSource = Commons.DEVICE.CODEBARREAD;
                // Only WAIT is checked here. There is no pause and WAIT_WITH_CODE is not read, so
                // that key may be absent for this device.
                if (Convert.ToBoolean(Convert.ToInt32(@params["WAIT"])) != true)
                {
                    rstthread.Set();
                }
            }
            catch (ThreadAbortException)
            {
                // The request has its answer when its threads are aborted: the answer stays as it is.
            }
            catch (System.Collections.Generic.KeyNotFoundException )
            {
                rpCodebar.Result = false;
                rpCodebar.Errors.Add("Parametos invalidos, no se encontro uno o más parametros de entrada");
                ResponseRequest.Add(rpCodebar);
                rstthread.Set();
            }
            catch (Exception )
            {
                rpCodebar.Result = false;
                rpCodebar.Errors.Add("Parametos invalidos, El valor de los parametros es invalido");
                ResponseRequest.Add(rpCodebar);
                rstthread.Set();
            }
        }
        #endregion
        #region TemplatePhonix
        /// <summary>
        /// Returns the first index where the arrays differ, or -1 when b1 matches b2 over the
        /// length of b1. For example, {1,2,3} against {1,5,3} gives 1. A b2 shorter than b1 throws
        /// IndexOutOfRangeException once the loop passes its end.
        /// </summary>
        private static int ByteArrayCompare(byte[] b1, byte[] b2)
        {
            for (int i = 0; i < b1.Length; i++)
            {
                if (b1[i] != b2[i])
                {
                    return i;
                }
            }
            return -1;
        }
        #endregion
        /// <summary>
        /// Resolves both paths to full form and tests whether filePath starts with the base folder.
        /// The comparison ignores case. An empty or null base means the current working directory.
        /// </summary>
        private static bool IsInsideFolder(string baseFolder, string filePath)
        {
            string root = Path.GetFullPath(String.IsNullOrEmpty(baseFolder) ? Environment.CurrentDirectory : baseFolder);
            // The trailing separator stops a sibling folder from passing. With the root at
            // C:\data\, the path C:\data2\x.bmp no longer matches.
            if (!root.EndsWith(Path.DirectorySeparatorChar.ToString()) && !root.EndsWith(Path.AltDirectorySeparatorChar.ToString()))
            {
                root += Path.DirectorySeparatorChar;
            }
            return Path.GetFullPath(filePath).StartsWith(root, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Returns null for null input. The MemoryStream is not disposed, because a GDI+ Bitmap
        /// needs its source stream open for as long as the bitmap is used.
        /// </summary>
        private System.Drawing.Image FromByteToBitmap(byte[] bitmap)
        {
            System.Drawing.Bitmap imag = null;
            if (bitmap != null)
            {
                MemoryStream ms1 = new MemoryStream(bitmap);
                ms1.Seek(0, System.IO.SeekOrigin.Begin);
                imag = new System.Drawing.Bitmap(ms1);
            }
            return imag;
        }
        /// <summary>
        /// Builds an MF fingerprint template from an image and returns its string form. A null
        /// image or a failed enroll returns "33" with an error added, and an exception returns null
        /// with its message. Callers treat any added error or a null result as failure.
        /// </summary>
        [STAThread]
        public string GetTemplate(System.Drawing.Image imagen, out List<string> errors)
        {
            System.Console.WriteLine("Generando Template");
            errors = new List<string>();
            string template;
            try
            {
                if (imagen != null)
                {
                    // A new device object is created for every call.
                    Calrilix.Biometry.MFUsbDevice usbDevice = new Calrilix.Biometry.MFUsbDevice();
                    Calrilix.Fingers.Finger.FingerTypes fingerType = Calrilix.Fingers.Finger.FingerTypes.Valid;
                    System.Console.WriteLine("enroll");
                    Calrilix.Biometry.TemplateContainer container = usbDevice.Enroll(ref imagen, 1, ref fingerType, 0, 0);
                    System.Console.WriteLine("fin enroll");
                    if (container.ErrorCode == Calrilix.Biometry.ErrorCode.SUCCEED)
                    {
                        System.Console.WriteLine("obetniendo template");
                        template = container.StringForm;
                        System.Console.WriteLine("fin template");
                    }
                    else
                    {
                        template = "33";
                        errors.Add("No se pudo obtener el template de la huella: " + container.ErrorCode);
                    }
                    // The image is disposed after a completed enroll, so callers must not use it
                    // afterwards. After an exception it is not disposed here.
                    imagen.Dispose();
                }
                else
                {
                    template = "33";
                    errors.Add("No se capturo la huella");
                }
            }
            catch (Exception e)
            {
                template = null;
                errors.Add(e.Message);
                Console.WriteLine(e.ToString());
            }
            return template;
        }
    }
}
#endregion
