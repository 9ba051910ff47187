/*
 * Wraps a NetScan ID-document scanner SDK. The constructor creates the SDK objects. init reads a
 * license key from CSSNLicense.ini in the folder given to the constructor, initialises the
 * scanning, ID-data, OCR, barcode and passport libraries with it, and collects readable error
 * messages. GetImageEnroll waits for paper, has the scanning library write a BMP into that same
 * folder, and returns the image as BMP bytes; scan turns SDK status codes into exceptions, which
 * GetImageEnroll turns into strings. Control runs from init, through any number of GetImageEnroll
 * calls, to deinit (also reached through abort), which stops and cleans the scanning library.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;

using System.IO;

using System.Runtime.InteropServices;

using Microsoft.Win32.SafeHandles;


namespace Calrilix.DocummentScanner
{
    public class DocummentScanner : IDisposable
    {
        /// <summary>
        /// SDK objects from the NetScanW namespace, created in the constructor. m_SLib is the
        /// scanning library that paper detection and image capture go through; the others are
        /// initialised in init and, except m_BarCode, not touched again here.
        /// </summary>
        private NetScanW.CBarCode m_BarCode;
        private NetScanW.CImage m_Image;
        private NetScanW.COcr m_Ocr;
        private NetScanW.CPassport m_Passport;
        private NetScanW.IdData m_IdData;
        private NetScanW.MagLib m_MagLib;
        private NetScanW.SLibEx m_SLib;
        /// <summary>
        /// A parallel set of SDK objects from the NetScanWex namespace, also created in the
        /// constructor.
        /// </summary>
        private NetScanWex.CBarCode m_BarCodeEx;
        private NetScanWex.CImage m_ImageEx;
        private NetScanWex.CPassport m_PassportEx;
        private NetScanWex.IdData m_IdDataEx;
        private NetScanWex.MagLib m_MagLibEx;
        private NetScanWex.SLibEx m_SLibEx;
        private string m_License;
        private short m_nscans;
        private short m_typescan;

        #region Keys
        private const short MAG_ERR_NONE = 1;                  //glb.ErrNone,				"Success        "
        private const short MAG_ERR_CARD_DETECTED = 2;         //glb.ErrCardDetected,		"Card Detected"
        private const short MAG_ERR_NO_FREE_COM = -30;         //glb.ErrNoFreeCom,			"No free COM"
        private const short MAG_ERR_NO_READER_FOUND = -31;     //glb.ErrNoDeviceFound,		"No device found"
        private const short MAG_ERR_BAD_PARAM = -32;           //glb.ErrBadPassent,			"Bad parameter"
        private const short MAG_ERR_CARD_NOT_DETECTED = -33;   //glb.ErrCardNotFound,		"Card not passent"
        private const short SERIAL_NOT_INIT = -34;             //glb.ScrSerialNotInit,		"Serial port not opened"
        private const short SERIAL_PORT_NOT_OPEN = -35;        //glb.ScrSerialNotOpen,		"Serial port not open"
        private const short SERIAL_PORT_CONFIG_FAIL = -36; 	   //glb.ScrSerialBadCfg,		"Serial port configuration failed"
        private const short SERIAL_COM_TIMEOUT_FAIL = -37; 	   //glb.ScrSerialRxError,		"Serial comunnication time out"
        private const short SERIAL_FAIL_TO_TX = -38;           //glb.ScrSerialFailToTx,		"Serial port failed to transmit"
        private const short UNKNOWN_FORMAT = 0;                //return "Unknown";
        private const short LONG_AAMVA = 1;                   //return "Long AAMVA";
        private const short SHORT_AAMVA = 2;                  //return "Short AAMVA";
        private const short OLD_CA_DMV = 3;                   //return "Old CA DMV";
        private const short OLD_LA_DMV = 4;                   //return "Old LA DMV";
        #endregion

        #region Constraints
        private const short RES_200 = 200;             //'200x200 DPI
        private const short RES_300 = 300;             //'300x300 DPI
        private const short RES_400 = 400;             //'400x400 DPI
        private const short RES_600 = 600;             //'600x600 DPI
        private const short CSSN_NONE = 0;             //Scanner type: None = 0
        private const short CSSN_600 = 1;              //Scanner type: Cyber Scan N(600) = 1
        private const short CSSN_800 = 2;              //Scanner type: Cyber Scan Pro(800) = 2
        private const short CSSN_800N = 3;             //Scanner type: Cyber Scan Pro N(800N) = 3
        private const short CSSN_1000 = 4;             //Scanner type: Cyber Scan DL(1000) = 4
        private const short CSSN_2000 = 5;             //Scanner type: Identity Scanner(2000) = 5
        private const short CSSN_2000N = 6;             //Scanner type: Identity Scanner N(2000N) = 6
        private const short CSSN_800E = 7;             //Scanner type: Cyber Scan Pro PLUS(800E) = 7
        private const short CSSN_800EN = 8;             //Scanner type: Cyber Scan Pro PLUS N(800EN) = 8
        private const short CSSN_3000 = 9;             //Scanner type: Cyber Scan DL PLUS N 3000 = 9
        private const short CSSN_4000 = 10;             //Scanner type: CyberScan DL P 4000 = 10 
        private const short GRAY_COLOR = 1;            // scanner gray color
        private const short BW = 2;                    // scanner black and white color
        private const short TRUECOLOR = 4;             // scanner true color
        /// <summary>
        /// CheckPaperInTray reduces paper-sensor and button readings to these two values before
        /// deciding.
        /// </summary>
        private const short SLIB_FALSE = 0;            //'False
        private const short SLIB_TRUE = 1;             // 'True
        #endregion

        #region Error codes
        /// <summary>
        /// Success is 1 and failures are negative, so every check compares against SLIB_ERR_NONE
        /// rather than zero. The width, height and resolution codes reuse -2 and -3, so a returned
        /// -2 or -3 reads the same as a general failure or a user cancel.
        /// </summary>
        private const short SLIB_ERR_NONE = 1;           //'Successful
        private const short SLIB_ERR_INVALID_SCANNER = -1;//'Library not support selected scanner
        private const short SLIB_ERR_SCANNER_GENERAL_FAIL = -2;//'Scanner general failure
        private const short SLIB_ERR_CANCELED_BY_USER = -3;//'Operation was canceled by user
        private const short SLIB_ERR_SCANNER_NOT_FOUND = -4;//'Scanner not attached or not supporter
        private const short SLIB_ERR_HARDWARE_ERROR = -5;//'Scanner hardware error
        private const short SLIB_ERR_PAPER_FED_ERROR = -6;//'A problem with paper in tray or jammed
        private const short SLIB_ERR_SCANABORT = -7;//'Scan operation was aborted
        private const short SLIB_ERR_NO_PAPER = -8;//'No paper in tray
        private const short SLIB_ERR_PAPER_JAM = -9;//'Paper in scanner is jammed
        private const short SLIB_ERR_FILE_IO_ERROR = -10;//'Failed to open, create or write into a file
        private const short SLIB_ERR_PRINTER_PORT_USED = -11;//'Scanner printer port is already used by another application
        private const short SLIB_ERR_OUT_OF_MEMORY = -12;//'Operation failed due to memory allocation failure
        private const short SLIB_ERR_BAD_WIDTH_PARAM = -2;//'Invalid width selected. Unit in 1/1000 mm (1 mm = 1000 unit)
        private const short SLIB_ERR_BAD_HEIGHT_PARAM = -3;//'Invalid height selected. Unit in 1/1000 mm (1 mm = 1000 unit)
        private const short SLIB_ERR_BAD_PARAM = -2;//'Invalid resolution selected, %0
        private const short SLIB_LIBRARY_ALREADY_INITIALIZED = -13;//'Library already init
        private const short SLIB_ERR_DRIVER_NOT_FOUND = -14;//'Scanner driver not found
        private const short GENERAL_ERR_PLUG_NOT_FOUND = -200;//'No disponse port serial or usb
        /// <summary>
        /// License results share the integer space of the SDK status codes (-20 to -22), which is
        /// why init and scan cast these members to int and compare them with rtcode.
        /// </summary>
        public enum ELicense //Valores de licencia de NetScan
        {
            LICENSE_VALID = 1,
            LICENSE_EXPIRED = -20,
            LICENSE_INVALID = -21,
            LICENSE_DOES_NOT_MATCH_LIBRARY = -22
        }
        public enum SCANNERID
        {
            ONE = 1,
            TWO = 2
        }
        private const string LICENSE_VALUE = "YOUR_LICENSE_KEY";//Licencia
        /// <summary>
        /// Folder, not file: the code appends "\\CSSNLicense.ini" and "\\documento.bmp" to it. The
        /// license and the scanned images therefore live side by side, and the value is expected
        /// without a trailing separator.
        /// </summary>
        private string APP_INI_FILE;//Ruta donde se localiza el archivo de licencia de Net Scan

        private const string INI_SECTION_LICENSE = "Data";//Nombre de Seccion donde se almacena la llave de licencia
        private const string INI_KEY_LICENSE = "License"; //Parametro donde se almacena la licencia

        private String mLicense;//Parametro para almacenar la licencia
        #endregion

        #region "Variables"
        /// <summary>
        /// Set by GetImageEnroll to the full path of the BMP it asks the scanner to write.
        /// </summary>
        public String ImgDir;//Parametro con  la ruta de archivo de imagen para el escenario 1
        public String ImgDir_1;//Parametro con  la ruta de archivo de imagen para el escenario 1
        public String ImgDir_2;//Parametro con  la ruta de archivo de imagen para el escenario 2
        /// <summary>
        /// init sets this to CSSN_800 on every call; scan checks it together with nscans to decide
        /// whether a second scan is returned.
        /// </summary>
        public short typescan;//Tipo de escaner
        #endregion
        /// <summary>
        /// Exposes the private state flag; init reports its result through its return value and
        /// does not change this flag.
        /// </summary>
        public bool _State
        {
            get { return state; }
            set { state = value; }
        }
        /// <summary>
        /// Exposes the private Error list. init and GetImageEnroll return their messages through
        /// their own out lists, not through this one.
        /// </summary>
        public List<String> Error1
        {
            get { return Error; }
            set { Error = value; }
        }
        #region "Variables privadas"

        #region IDispose
        private bool disposed = false;
        /// <summary>
        /// This handle is the only resource released by Dispose; it wraps IntPtr.Zero and owns it.
        /// </summary>
        private SafeHandle handle = new SafeFileHandle(IntPtr.Zero, true); // dummy wrapper around a native resource for example purposes
        #endregion

        /// <summary>
        /// scan returns bytes only when this is 0, or when it is 1 and typescan is CSSN_800; any
        /// other value makes scan return null.
        /// </summary>
        private short nscans = 0;//Parametro que va incrementando por cada vez que se realiza el escaneo
        private bool state = false;
        #endregion

        #region "Variables Publicas"

        List<String> Error = new List<String>();//Parametro para almacenar los errores encontrados
        #endregion


        /// <summary>
        /// path is the folder used for both the license file and the scan output; it is stored as
        /// given and is first touched by init or GetImageEnroll.
        /// </summary>
        public DocummentScanner(String path)
        {
            APP_INI_FILE = path;
            Error = new List<string>();
            m_BarCode = new NetScanW.CBarCode();    
            m_Image = new NetScanW.CImage();         
            m_Ocr = new NetScanW.COcr();             
            m_Passport = new NetScanW.CPassport();   
            m_IdData = new NetScanW.IdData();      
            m_MagLib = new NetScanW.MagLib();
            m_SLib = new NetScanW.SLibEx();
            m_BarCodeEx = new NetScanWex.CBarCode();
            m_ImageEx = new NetScanWex.CImage();
            m_PassportEx = new NetScanWex.CPassport();
            m_IdDataEx = new NetScanWex.IdData();
            m_MagLibEx = new NetScanWex.MagLib();
            m_SLibEx = new NetScanWex.SLibEx();
        }

        /// <summary>
        /// Does no cleanup; the SDK is stopped only through deinit or abort.
        /// </summary>
        ~DocummentScanner()
        {
            GC.SuppressFinalize(this);
        }

        #region Metodos Publicos

        /// <summary>
        /// Returns false at once if the scanning library or the ID-data, OCR or barcode library
        /// reports a license error. A passport license error clears State but lets the remaining
        /// steps finish. Other failures are either added to error or ignored, and the method keeps
        /// going. An exception, including the ones GetLicense throws for a missing file or key, is
        /// added to error but leaves the result true. Callers therefore have to inspect error as
        /// well as the bool.
        /// </summary>
        public bool init(out List<String> error)
        {
            typescan = CSSN_800;
            int rtcode = 0;
            bool State = false;
            State = true;
            error = new List<String>();
            try
            {

                mLicense = GetLicense();
                // Driver-not-found, already-initialised and scanner-not-found are recorded without
                // stopping. Invalid or expired licenses both add "Expired Licence" and return
                // false. Any other non-success code passes silently.
                rtcode = m_SLib.InitLibrary(mLicense);
                if (rtcode != SLIB_ERR_NONE)
                    switch (rtcode)
                    {
                        case SLIB_ERR_DRIVER_NOT_FOUND: error.Add("Error: The scanner's driver was not found. Please re-install the driver and re-start the application."); break;
                        case SLIB_LIBRARY_ALREADY_INITIALIZED: error.Add("Error: Library is already loaded."); break;
                        case (int)ELicense.LICENSE_INVALID:
                        case (int)ELicense.LICENSE_EXPIRED: error.Add("Error: Expired Licence"); return false;
                        case SLIB_ERR_SCANNER_NOT_FOUND: error.Add("Error: The scanner is not connected to the PC. Please connect and re-start the application."); break;
                    }

                // The else pairs with the inner if, so it runs only when rtcode is -200 (no plug).
                // License codes -20, -21 and -22 end init with false. Other failure codes add
                // nothing.
                rtcode = m_IdData.InitLibrary(mLicense);
                if (rtcode != SLIB_ERR_NONE)
                    if (rtcode != GENERAL_ERR_PLUG_NOT_FOUND)
                        switch (rtcode)
                        {
                            case (int)ELicense.LICENSE_INVALID: error.Add("Error: invalid licence for SDK"); return false;
                            case (int)ELicense.LICENSE_EXPIRED: error.Add("Error: Expired Licence"); return false;
                            case (int)ELicense.LICENSE_DOES_NOT_MATCH_LIBRARY: error.Add("Error: licence doesnt match with library"); return false;
                        }
                    else
                        error.Add("Error: The scanner is not attached or license expired.");

                // Same handling as the ID-data library; the literal 1 equals SLIB_ERR_NONE.
                rtcode = m_Ocr.InitLibrary(mLicense);
                if (rtcode != 1)
                    if (rtcode != GENERAL_ERR_PLUG_NOT_FOUND)
                        switch (rtcode)
                        {
                            case (int)ELicense.LICENSE_INVALID: error.Add("Error: invalid licence for SDK"); return false;
                            case (int)ELicense.LICENSE_EXPIRED: error.Add("Error: Expired Licence"); return false;
                            case (int)ELicense.LICENSE_DOES_NOT_MATCH_LIBRARY: error.Add("Error: licence doesnt match with library"); return false;
                        }
                    else
                        error.Add("Error: The scanner is not attached or license expired.");

                // Same handling as the ID-data library.
                rtcode = m_BarCode.InitLibrary(mLicense);
                if (rtcode != SLIB_ERR_NONE)
                    if (rtcode != GENERAL_ERR_PLUG_NOT_FOUND)
                        switch (rtcode)
                        {
                            case (int)ELicense.LICENSE_INVALID: error.Add("Error: invalid licence for SDK"); return false;
                            case (int)ELicense.LICENSE_EXPIRED: error.Add("Error: Expired Licence"); return false;
                            case (int)ELicense.LICENSE_DOES_NOT_MATCH_LIBRARY: error.Add("Error: licence doesnt match with library"); return false;
                        }
                    else
                        error.Add("Error: The scanner is not attached or license expired.");

                // Unlike the libraries above, license failures here only set State to false and
                // break, so init still returns normally. A -200 code adds no message.
                rtcode = m_Passport.Init(mLicense);
                if (rtcode != 1)
                {
                    if (rtcode != GENERAL_ERR_PLUG_NOT_FOUND)
                        switch (rtcode)
                        {
                            case (int)ELicense.LICENSE_INVALID: error.Add("Error: invalid licence for SDK"); State = false; break;
                            case (int)ELicense.LICENSE_EXPIRED: error.Add("Error: Expired Licence"); State = false; break;
                            case (int)ELicense.LICENSE_DOES_NOT_MATCH_LIBRARY: error.Add("Error: licence doesnt match with library"); State = false; break;
                        }
                }
            }
            catch (Exception exc)
            {
                // exc.Message is appended to a fixed prefix; the exception thrown by GetLicense
                // lands here.
                error.Add("Check the configuration status of the scanner to perform operation " + exc.Message);
            }
            return State;
        }

        /// <summary>
        /// Stops the barcode scan, clears the scanning library's internal image, then stops and
        /// cleans that library.
        /// </summary>
        public void deinit()
        {
            m_BarCode.StopScan();
            m_SLib.ResetIntImage();
            m_SLib.StopScan();
            m_SLib.Clean();
        }

        /// <summary>
        /// Reports true only when the reading equals SLIB_TRUE. For CSSN_1000 and CSSN_4000 the
        /// reading comes from the front button, for CSSN_NONE it is forced false, and for every
        /// other type it is the PaperInTray sensor. For example, a CSSN_1000 with PressedButton 0
        /// gives SLIB_FALSE and returns false. A PaperInTray result of -1 or a license code also
        /// returns false.
        /// </summary>
        private bool CheckPaperInTray()
        {
            int rtcode = 0;
            bool bread = false;

            switch (m_SLib.ScannerType)
            {
                case CSSN_NONE: rtcode = SLIB_FALSE; break;
                case CSSN_4000:
                    if (m_SLib.PressedButton > 0)
                        rtcode = SLIB_TRUE;
                    else
                        rtcode = SLIB_FALSE;
                    break;
                case CSSN_1000:
                    if (m_SLib.PressedButton > 0)
                        rtcode = SLIB_TRUE;
                    else
                        rtcode = SLIB_FALSE;
                    break;
                default:
                    rtcode = m_SLib.PaperInTray;
                    break;
            }
            // Every listed case except SLIB_TRUE leaves bread false, as does any unlisted code.
            switch (rtcode)
            {
                case SLIB_ERR_INVALID_SCANNER: break;
                case SLIB_FALSE: break;
                case SLIB_TRUE: bread = true; break;
                case (int)ELicense.LICENSE_INVALID: break;
                case (int)ELicense.LICENSE_EXPIRED: break;
            }
            return bread;
        }

        /// <summary>
        /// Scans CSSNLicense.ini line by line and keeps the text after the first '=' on the last
        /// line that contains "license" (any case) and an '='. For example, "License=ABC" yields
        /// "ABC", while "License = ABC" yields " ABC" because nothing is trimmed. Returns an empty
        /// string if the file is missing or no line matches.
        /// </summary>
        private String readLicence()
        {
            String lic = "";
            String read = "";
            if (File.Exists(APP_INI_FILE + "\\CSSNLicense.ini"))
                using (StreamReader sr = new StreamReader(APP_INI_FILE + "\\CSSNLicense.ini"))
                {
                    while ((read = sr.ReadLine()) != null)
                        if (read.ToLower().Contains("license") && read.ToLower().Contains("="))
                            lic = read.Substring(read.IndexOf('=') + 1, read.Length - (read.IndexOf('=') + 1));
                }
            return lic;
        }
        
        /// <summary>
        /// Throws when the file is missing or readLicence finds no key. The text goes to
        /// ArgumentNullException's single-string constructor, which treats it as the parameter
        /// name, so it shows up inside the message that init records.
        /// </summary>
        private String GetLicense()
        {
            String s = null;
            if (File.Exists(APP_INI_FILE + "\\CSSNLicense.ini"))
            {
                s = readLicence();
                if (string.IsNullOrEmpty(s))
                    throw new ArgumentNullException("Licence key not found");
            }
            else
                throw new ArgumentNullException("Licence file not found");
            return s;
        }

        /// <summary>
        /// Returns the scanned image as BMP bytes, or null when the scanner reports zero validity,
        /// the id is unknown, or scan fails. Any failure text is put in error. The call blocks
        /// until paper is detected.
        /// </summary>
        public byte[] GetImageEnroll(SCANNERID nscanid, out List<String> error)
        {
            // Removes the file left by an earlier scanner-one scan. Because this runs before the
            // try, an IO exception here reaches the caller instead of the error list.
            File.Delete(APP_INI_FILE + "\\documento.bmp");
            error = new List<String>();
            byte[] imagen=null;
            try
            {
                switch (nscanid)
                {
                    case SCANNERID.ONE:
                        // Convert.ToBoolean on a short is true for any non-zero value, so -1
                        // (SLIB_ERR_INVALID_SCANNER) also passes here, and scan then throws
                        // "Scanner disconnected".
                        if (Convert.ToBoolean(m_SLib.IsScannerValid))
                        {
                            String path = APP_INI_FILE + "\\";
                            ImgDir = path + "documento.bmp";
                            // Polls every 200 ms with no limit, so the thread waits here until
                            // CheckPaperInTray reports paper or a pressed button.
                            while (!CheckPaperInTray())
                            {
                                System.Threading.Thread.Sleep(200);
                            }
                            imagen = scan(ImgDir);
                            // Writes 0 (SLIB_FALSE) to the tray flag after a scanner-one scan; the
                            // scanner-two branch does not.
                            m_SLib.PaperInTray = 0;
                        }
                        break;
                    case SCANNERID.TWO:
                        if (Convert.ToBoolean(m_SLib.IsScannerValid))
                        {
                            String path2 = APP_INI_FILE + "\\";
                            ImgDir = path2 + "documento2.bmp";
                            while (!CheckPaperInTray())
                            {
                                System.Threading.Thread.Sleep(200);
                            }
                            imagen = scan(ImgDir);
                        }
                        break;
                    default:
                        break;
                }
            }
            catch (Exception e)
            {
                // ToString includes the exception type and stack trace, not just the message.
                error.Add(e.ToString());
            }
            return imagen;
        }

        /// <summary>
        /// Configures the scanning library, has it write the image to pathFile, and, if the status
        /// is success, reads that file back as BMP bytes.
        /// </summary>
        private byte[] scan(String pathFile)
        {
            Bitmap scannedImage;

            short rtcode;
            Byte[] aux = null;

            rtcode = m_SLib.IsScannerValid;
            if (rtcode == SLIB_ERR_INVALID_SCANNER)
                throw new System.SystemException("Scanner disconnected");

            // These settings are reapplied before every scan: 200 dpi true colour with a fixed
            // height of 800 and width of 500.
            m_SLib.Resolution = RES_200;
            m_SLib.ScannerColorScheme = TRUECOLOR;

            m_SLib.ScanHeight = 800;                   //Height for scan >>
            m_SLib.ScanWidth = 500;                    //Width for scan >>

            m_SLib.ScanToFileEx(pathFile); // Guarda la imagen escaneada en la ruta apuntada por pathFile

            // Status codes listed below throw SystemException. Any other non-success code, such as
            // -13, returns null without an exception, so GetImageEnroll then returns null with an
            // empty error list.
            rtcode = m_SLib.LastErrorStatus;
            if (rtcode != SLIB_ERR_NONE)
                switch (rtcode)
                {
                    case (int)ELicense.LICENSE_EXPIRED: throw new System.SystemException("Error: Expired Licence");
                    case (int)ELicense.LICENSE_INVALID: throw new System.SystemException("licence doesnt match with library");
                    case SLIB_ERR_SCANNER_GENERAL_FAIL: throw new System.SystemException("Error: General failure");
                    case SLIB_ERR_CANCELED_BY_USER: throw new System.SystemException("Process canceled");
                    case SLIB_ERR_SCANNER_NOT_FOUND: throw new System.SystemException("Scanner not found");
                    case SLIB_ERR_HARDWARE_ERROR: throw new System.SystemException("Hardware failure");
                    case SLIB_ERR_PAPER_FED_ERROR: throw new System.SystemException("Problem with paper");
                    case SLIB_ERR_SCANABORT: throw new System.SystemException("Scan Aborted");
                    case SLIB_ERR_NO_PAPER: throw new System.SystemException("Problem with paper");
                    case SLIB_ERR_PAPER_JAM: throw new System.SystemException("Problem with paper");
                    case SLIB_ERR_FILE_IO_ERROR: throw new System.SystemException("Hardware I/O failure");
                    case SLIB_ERR_PRINTER_PORT_USED: throw new System.SystemException("Printer port is used by another process");
                    case SLIB_ERR_OUT_OF_MEMORY: throw new System.SystemException("Without memory");
                    case SLIB_ERR_INVALID_SCANNER: throw new System.SystemException("Scanner not supported");
                    default: return aux;
                }

            // Image.FromFile keeps the file locked until the bitmap is disposed. Disposing it
            // after copying lets the next GetImageEnroll delete or overwrite the file.
            if (nscans == 0)//Guarda la imagen cuando solo se realize un solo escaneo
            {
                scannedImage = (Bitmap)System.Drawing.Image.FromFile(pathFile);
                using (MemoryStream memoryStream = new MemoryStream())
                {
                    scannedImage.Save(memoryStream, ImageFormat.Bmp);
                    aux = memoryStream.ToArray();
                }
                scannedImage.Dispose();
            }

            // The non-short-circuit & evaluates both sides. When nscans is 0 this block is skipped
            // because nscans is not 1, so at most one of the two blocks fills aux.
            if (typescan == CSSN_800 & nscans == 1) //Guarda el cuando se realiza un segundo escaneo (Cedula México Credencial Votar)
            {
                scannedImage = (Bitmap)System.Drawing.Image.FromFile(pathFile);
                using (MemoryStream memoryStream = new MemoryStream())
                {
                    scannedImage.Save(memoryStream, ImageFormat.Bmp);
                    aux = memoryStream.ToArray();
                }
                scannedImage.Dispose();
            }
            return aux;

        }
        
        //Metodo(s) Publicos.
        public void abort()
        {
            // Same effect as deinit.
            deinit();
        }
        #endregion

        #region "Methods/Functions"
        #region IDispose
        /// <summary>
        /// Releases only the handle; the SDK libraries stay active until deinit or abort is called.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposed flag turns repeated calls into no-ops. The handle is released only when
        /// called from Dispose() with disposing true.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposed)
                return;

            if (disposing)
            {
                handle.Dispose();
            }

            disposed = true;
        }
        #endregion

        #endregion
    }
}
