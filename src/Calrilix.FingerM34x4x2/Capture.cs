/*
 * Wraps a native fingerprint scanner library to list connected scanners, initialise one and
 * capture flat finger images as BMP bytes. getScaners builds scanner records from the library's
 * connected-device list. init starts a device and registers UserResultFuc as its image callback.
 * GetImageEnroll then sets LEDs and capture mode, starts the capture and blocks on a
 * ManualResetEvent until the callback turns the raw 8-bit buffer into a greyscale bitmap, or until
 * the timeout passes. The callback and the waiting caller share _resultimage, globalerrors and
 * waitresult, so init must run before GetImageEnroll or no callback arrives. Failures are reported
 * through lists of error strings rather than exceptions.
 */
using System;
using System.Runtime.InteropServices;
using static CG4Essentials.APIWrapper;
using System.Drawing;
using System.Drawing.Imaging;
using System.Collections.Generic;
using System.IO;
using System.Timers;
using System.Threading;

namespace Calrilix.FingerM34x4x2
{
    /// <summary>
    /// Holds the capture target choices that GetImageEnroll maps onto the library's image types.
    /// </summary>
    public class Commons
    {
        public Commons()
        {
        }
        /// <summary>
        /// RIGTH_HAND selects flat right fingers, LEFT_HAND flat left fingers and THUMB both
        /// thumbs, each with its own finger LED setting in setmode.
        /// </summary>
        public enum TypeImage
        {
            RIGTH_HAND = 0,
            LEFT_HAND = 1,
            THUMB = 2
        }
    }

    /// <summary>
    /// Drives one capture at a time: _resultimage, globalerrors and waitresult hold a single
    /// result, so overlapping GetImageEnroll calls would share them.
    /// </summary>
    public class ReaderM3
    {
        /// <summary>
        /// Filled in place by the library in getScaners; nDevConnected gives how many entries of
        /// scannerType are valid.
        /// </summary>
        private CG4MScannerExist _tScannerExist;
        /// <summary>
        /// Reused list, cleared on each getScaners call and returned by reference, so earlier
        /// returned lists change too.
        /// </summary>
        private List<scanner> _ScanerConnected;
        /// <summary>
        /// The setter stores the value in milliseconds, for example 10 becomes 10000; unset, the
        /// capture waits 10 seconds.
        /// </summary>
        public int timeout { set { _timeout = value * 1000; } }
        private System.Timers.Timer timerout      = new System.Timers.Timer();
        /// <summary>
        /// Set by GetDeviceType from the device's model string during init; stays CG4_SCANNER_NULL
        /// if no pattern matches.
        /// </summary>
        private CG4ScannerType m_ScannerType      = CG4ScannerType.CG4_SCANNER_NULL;
        /// <summary>
        /// Kept in a field so the delegate handed to the native library stays referenced by this
        /// object for as long as the reader lives.
        /// </summary>
        public CG4_CallbackResultImage _CallbackResultImageDelegate =null;
        private Image _resultimage               = null;
	/// <summary>
	/// Errors raised on the callback thread, copied into the caller's list after the wait in
	/// GetImageEnroll.
	/// </summary>
	private List<string> globalerrors;
	/// <summary>
	/// Starts unsignalled; reset before each capture and signalled once by UserResultFuc.
	/// </summary>
	private ManualResetEvent waitresult;
        private int _timeout = 10000;
        public ReaderM3(string pathlibrary) 
        {
            globalerrors             = new List<string>();
  	    _ScanerConnected         = new List<scanner>();
	waitresult = new ManualResetEvent (false);
            _tScannerExist           = new CG4MScannerExist();
            _CallbackResultImageDelegate = UserResultFuc;
            timerout.Elapsed                += timerout_Elapsed;
        }
        /// <summary>
        /// Returns an empty list with one message in error when the library call fails; otherwise
        /// one record per connected device.
        /// </summary>
        public List<scanner> getScaners(out List<string> error)
        {
            _ScanerConnected.Clear();
            error     = new List<string>();
            ReturnCodes result = ReturnCodes.CG4_STATUS_OK;
            String devtype = "";
            result = CG4_M_Main_GetConnectedScanner(ref _tScannerExist);
            if (result != ReturnCodes.CG4_STATUS_OK)
            {
                error.Add("CG4_M_Main_GetConnectedScanner failed, returned code: " + result);
            }
            else
            {
                // The loop index becomes the scanner Id, which every later library call takes as
                // its device number.
                for (int i = 0; i < _tScannerExist.nDevConnected; i++)
                {
                    if (_tScannerExist.scannerType[i] == CG4ScannerType.CG4_SCANNER_CS500I)
                    {
                        devtype = "CS500I";
                    }
                    else if (_tScannerExist.scannerType[i] == CG4ScannerType.CG4_SCANNER_CS500E)
                    {
                        devtype = "CS500E";
                    }
                    else if (_tScannerExist.scannerType[i] == CG4ScannerType.CG4_SCANNER_CSD450)
                    {
                        devtype = "CSD450";
                    }
                    else if (_tScannerExist.scannerType[i] == CG4ScannerType.CG4_SCANNER_CSD330)
                    {
                        devtype = "CSD330";
                    }
                    else if (_tScannerExist.scannerType[i] == CG4ScannerType.CG4_SCANNER_CSD200)
                    {
                        devtype = "CSD200";
                    }
                    else if (_tScannerExist.scannerType[i] == CG4ScannerType.CG4_SCANNER_CS500P)
                    {
                        devtype = "CS500P";
                    }
                    else if (_tScannerExist.scannerType[i] == CG4ScannerType.CG4_SCANNER_CS1000P)
                    {
                        devtype = "CS1000P";
                    }
                    else if (_tScannerExist.scannerType[i] == CG4ScannerType.CG4_SCANNER_CSD100)
                    {
                        devtype = "CSD100";
                    }
                    else if (_tScannerExist.scannerType[i] == CG4ScannerType.CG4_SCANNER_CSD450K)
                    {
                        devtype = "CSD450K";
                    }
                    else if (_tScannerExist.scannerType[i] == CG4ScannerType.CG4_SCANNER_CS1000E)
                    {
                        devtype = "CSD1000e";
                    }
                    _ScanerConnected.Add(new scanner(i, devtype));
                }
            }
            return _ScanerConnected;

        }

        /// <summary>
        /// Returns null until a getScaners call has found at least one device.
        /// </summary>
        public scanner getFirstScaner()
        {
            scanner result = null;
            if (_ScanerConnected.Count > 0)
            {
                result = _ScanerConnected[0];
            }
            return result;
        }
        /// <summary>
        /// Only starts the capture; the image arrives later through UserResultFuc, so callers wait
        /// on waitresult as GetImageEnroll does.
        /// </summary>
        public bool startCapture(scanner currentscanner, int count_fingers, out List<string> errors)
        {
            ReturnCodes result = ReturnCodes.CG4_STATUS_OK;
            errors = new List<string>();
            try
            {
                result = CG4_M_Capture_Start(currentscanner.Id, count_fingers, true);
                if (result == ReturnCodes.CG4_STATUS_OK)
                {
                    return true;

                }
                else
                {
                    // On failure the list holds the status code's enum name.
                    errors.Add(result.ToString());
                    return false;
                }
                
            }
            catch (Exception e)
            {
                errors.Add(e.Message);
                return false;
            }
        }

        /// <summary>
        /// Stops a running capture on the given device; an exception's full text, stack included,
        /// goes into the list.
        /// </summary>
        public bool abort(scanner currentscaner, out List<string> erros)
        {
            ReturnCodes result = ReturnCodes.CG4_STATUS_OK;
            erros = new List<string>();
            try
            {
                result = CG4_M_Capture_Abort(currentscaner.Id);

                if (result == ReturnCodes.CG4_STATUS_OK)
                {
                    return true;
                }
                else
                {
                    erros.Add(result.ToString());
                    return false;
                }
            }
            catch (Exception e)
            {
                erros.Add(e.ToString());
                return false;
            }
        }

        /// <summary>
        /// Returns BMP-encoded bytes of the captured image, or null with reasons in errors, after
        /// waiting up to the configured timeout.
        /// </summary>
        public byte[] GetImageEnroll(scanner currentscaner, Commons.TypeImage typeimg, int count_fingers, out List<string> errors)
        {
            // The previous capture's bitmap is released before the fields are cleared for this
            // call.
            if (_resultimage != null)
            {
                _resultimage.Dispose();
            }
	    byte[] result  = null;
	    // Reset happens before startCapture, so a signal left from an earlier capture cannot
	    // release this wait early.
	    waitresult.Reset ();
            _resultimage = null;
            globalerrors.Clear();
            errors = new List<string>();
            List<string> erros = new List<string>();
		    // A typeimg value outside the three enum members sets no mode and no LEDs before the
		    // capture starts.
		    switch (typeimg)
            {
                case Commons.TypeImage.RIGTH_HAND:
                    setmode(count_fingers,currentscaner, CG4ImageType.CG4_FLAT_RIGHT_FINGERS,out erros);
                    break;
                case Commons.TypeImage.LEFT_HAND:
                    setmode(count_fingers, currentscaner, CG4ImageType.CG4_FLAT_LEFT_FINGERS, out erros);
                    break;
                case Commons.TypeImage.THUMB:
                    setmode(count_fingers, currentscaner, CG4ImageType.CG4_FLAT_TWO_THUMBS, out erros);
                    break;
            }
            // Errors from setmode and startCapture are gathered but do not stop the method; it
            // still waits for a result.
            errors.AddRange(erros);
            startCapture(currentscaner, count_fingers,out erros);
            errors.AddRange(erros);
	    // Blocks until UserResultFuc sets waitresult, or for timeout at most.
	    if (!waitresult.WaitOne(_timeout)) { errors.Add("Tiempo de espera agotado para capturar la Huella."); }
            // Read only after the wait, so messages the callback added for this capture are
            // included.
            errors.AddRange(globalerrors);
            using (MemoryStream ms = new MemoryStream())
            {
                // _resultimage is null when this capture gave no image; the method then returns
                // null instead of a bitmap, with the reasons in errors.
                if (_resultimage != null)
                {
                    // Bmp keeps the 8-bit indexed greyscale data and its palette.
                    _resultimage.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp);
                    result = ms.ToArray();
                }
            }
	    return result;
        }

        private void beepControl(int beep)
        {
            CG4_Controls_Beeper(beep);
        }
        private void SetFingerLed(int status)
        {
            CG4_Controls_SetLEDs(CG4LedType.CG4_LED_FINGER, status);
        }
        /// <summary>
        /// Searches str1 for str2; on a mismatch i moves back by j so the scan resumes one past
        /// where the partial match began. position is the index where str2's last character
        /// matched, or -1.
        /// </summary>
        public int strstr(String str1, String str2)
        {
            int j;
            int position = -1;

            int i = 0;
            for (j = 0; i <= str1.Length - str2.Length; i++)
            {
                if (str1[i] == str2[j])
                {
                    if (j == str2.Length - 1)
                    {
                        position = i;
                        break;
                    }
                    j++;
                }
                else
                {
                    i = i - j;
                    j = 0;
                }
            }
            return position;
        }
        /// <summary>
        /// Matches are tested in order and the first hit wins, except CS1000e, which is checked
        /// last on its own and overrides any earlier match.
        /// </summary>
        private void GetDeviceType(scanner Device)
        {
            CG4PropertyInfo Info = new CG4PropertyInfo();
            ReturnCodes ret = CG4_M_Main_GetDeviceInfo(Device.Id, ref Info);
            string Model = new string(Info.szModel);
            // Any match of these multi-character patterns yields a position above 0, so the test
            // reads as found.
            if (strstr(Model, "CS500e") > 0)
            {
                m_ScannerType = CG4ScannerType.CG4_SCANNER_CS500E;
            }
            else if (strstr(Model, "CSD330") > 0)
            {
                m_ScannerType = CG4ScannerType.CG4_SCANNER_CSD330;
            }
            else if (strstr(Model, "CS500i") > 0)
            {
                m_ScannerType = CG4ScannerType.CG4_SCANNER_CS500I;
            }
            else if (strstr(Model, "CS500p") > 0)
            {
                m_ScannerType = CG4ScannerType.CG4_SCANNER_CS500P;
            }
            else if (strstr(Model, "CSD200") > 0)
            {
                m_ScannerType = CG4ScannerType.CG4_SCANNER_CSD200;
            }
            else if (strstr(Model, "CSD450") > 0)
            {
                m_ScannerType = CG4ScannerType.CG4_SCANNER_CSD450;
            }
            else if (strstr(Model, "CSD100") > 0)
            {
                m_ScannerType = CG4ScannerType.CG4_SCANNER_CSD100;
            }
            else if (strstr(Model, "CSD450k") > 0)
            {
                m_ScannerType = CG4ScannerType.CG4_SCANNER_CSD450K;
            }
            else if (strstr(Model, "CS1000p") > 0)
            {
                m_ScannerType = CG4ScannerType.CG4_SCANNER_CS1000P;
            }

            if (strstr(Model, "CS1000e") > 0)
            {
                m_ScannerType = CG4ScannerType.CG4_SCANNER_CS1000E;
            }
        }
        /// <summary>
        /// Lights the finger LEDs for the chosen hand, then sets flat capture at 500 resolution.
        /// The method returns true when the SetMode call returns without throwing.
        /// </summary>
        private bool setmode(int count_fingers,scanner currentscaner, CG4ImageType imagetype , out List<string> erros)
        {
            erros = new List<string>();
            ReturnCodes result = ReturnCodes.CG4_STATUS_OK;
            CG4ImageResolution imageResolution = CG4ImageResolution.CG4_IMAGE_RESOLUTION_500;

            // unsafe is needed to pass the addresses of the four reserved locals to the native
            // call.
            unsafe
            {
                Boolean capExtFrame = true;
                Boolean returnExtFrame = false;

                int reserved1 = 0;
                int reserved2 = 0;
                int reserved3 = 0;
                int reserved4 = 0;

                switch (imagetype)
                {
                    case CG4ImageType.CG4_FLAT_RIGHT_FINGERS:
                        //Selects the lamp ON for Right hand
                        SetFingerLed(0xF7);
                        break;
                    case CG4ImageType.CG4_FLAT_LEFT_FINGERS:
                        //Selects the lamp ON for Left hand
                        SetFingerLed(0xFE);
                        break;
                    case CG4ImageType.CG4_FLAT_TWO_THUMBS:
                        //Selects the lamp ON for both Thumb
                        SetFingerLed(0x0F);
                        break;
                    default:
                        break;
                }
                try
                {
                    result = CG4_M_Capture_SetMode(currentscaner.Id, imagetype, imageResolution, capExtFrame,
                  returnExtFrame, &reserved1, &reserved2, &reserved3, &reserved4);
                    return true;
                }
                catch (Exception ex)
                {
                    erros.Add(ex.ToString());
                    return false;
                }


            }
        }
        private void SetstatusLed(int status)
        {
            CG4_Controls_SetLEDs(CG4LedType.CG4_LED_STATUS, status);
        }

        /// <summary>
        /// GetDeviceType runs before Initialize. Both a fresh start and CG4_ERR_IS_INITIALIZED
        /// count as success.
        /// </summary>
        public bool init(scanner currentscaner, out List<string> erros)
        {
            int texin = 0;
            erros = new List<string>();
            ReturnCodes result = ReturnCodes.CG4_STATUS_OK;
            GetDeviceType(currentscaner);
            result = CG4_M_Main_Initialize(currentscaner.Id, ref texin);



            // Callback registration and roll parameters run only on a fresh start. An already
            // initialised device goes straight to the LED and beep sequence.
            if ((result == ReturnCodes.CG4_STATUS_OK) || (result == ReturnCodes.CG4_ERR_IS_INITIALIZED))
            {
                if (result == ReturnCodes.CG4_STATUS_OK)
                {
                    // texin is the handle filled in by Initialize and is used for registration.
                    // Other calls use scanner.Id instead.
                    result = CG4_M_Capture_RegisterCallbackResultImage(texin, _CallbackResultImageDelegate, this);
                    if (result != ReturnCodes.CG4_STATUS_OK)
                    {
                        erros.Add("CG4_M_Capture_RegisterCallbackResultImage failed, returned code: " + result);
                        return false;
                    }
                    // These values are passed to the library as they stand. They affect rolled
                    // captures, while this class's own capture mode is flat.
                    CgRollParameters rollParameter;
                    // Initialize 'rollParameter'
                    rollParameter.MaxFrameNumber        = 100;
                    rollParameter.SlideDetectionStatus  = 1;
                    rollParameter.SlidingPixelCounter   = 31000;
                    rollParameter.SlidingPercentageThreshold = 0.26f;
                    rollParameter.SlidingSADMeanThreshlod = 36;
                    rollParameter.RollBackThreshold = -100;
                    rollParameter.CheckSensorThreshold = 255;

                    result = CG4_M_Capture_SetRollParameters(texin, rollParameter);

                    if (result != ReturnCodes.CG4_STATUS_OK)
                    {
                        erros.Add("CG4_M_Capture_SetRollParameters failed, returned code: " + result);
                        return false;
                    }

                }



                // Switches both LED groups off with a beep between, then on with a second beep, as
                // a visible and audible sign that the device is ready.
                SetstatusLed(0x00);
                beepControl(0x04);
                SetFingerLed(0x00);
                beepControl(0x04);
                SetstatusLed(0xff);
                SetFingerLed(0xff);
                return true;

            }
            else if (result == ReturnCodes.CG4_ERR_USB_VERSION_NO_SUPPORT)
            {
                // Reported separately so callers can tell that the device needs a faster USB mode.
                erros.Add("This device can NOT run on the full speed mode. Code = " + result);
                return false;
            }
            else
            {
                erros.Add("Call CG4_M_Main_Initialize return code = " + result);
                return false;
            }
        }

        /// <summary>
        /// Deinitialises the device by its Id; the error list receives the status name or the
        /// exception message.
        /// </summary>
        public bool uinit(scanner currentscanner, out List<string> erros)
        {
            ReturnCodes result = ReturnCodes.CG4_STATUS_OK;
            erros = new List<string>();

            try
            {
                result = CG4_M_Main_DeInitialize(currentscanner.Id);

                if (result == ReturnCodes.CG4_STATUS_OK)
                {
                    return true;
                }
                else
                {
                    erros.Add(result.ToString());
                    return false;
                }

            }
            catch (Exception e)
            {
                erros.Add(e.Message);
                return false;
            }
        }

        #region Time out callback
        /// <summary>
        /// Subscribed in the constructor but empty; the capture wait relies on WaitOne's timeout
        /// instead.
        /// </summary>
        private static void timerout_Elapsed(object sender, ElapsedEventArgs e)
        {
        }
        #endregion
        //------ callbackfunction to process finger image------
        public void UserResultFuc(Object pContext, Int32 imageStatus, ImageData image, CG4ImageType imageType, Int32 detectedOdbjects)
        {
            try
            {
                // This runs on the driver's callback thread. waitresult.Set below must be reached
                // on every path, or GetImageEnroll waits until its timeout.
                CG4_Controls_Beeper(0x03);

                // One byte per pixel, so a 400×500 image copies 200,000 bytes from the native
                // buffer.
                int numBytes = (int)image.Width * (int)image.Height;
                Byte[] ImgBytes = new Byte[numBytes];
                Marshal.Copy(image.Buffer, ImgBytes, 0, numBytes);
                Bitmap Bit = CreateGreyscaleBitmap(ImgBytes, (int)image.Width, (int)image.Height);
                // If CreateGreyscaleBitmap returned null, this call throws, and the error is kept.
                Bit.RotateFlip(RotateFlipType.Rotate180FlipX);
                // Written on the callback thread and read by GetImageEnroll only after waitresult
                // is set.
                _resultimage = Bit;
            }
            catch (Exception usrRstEx)
            {
	      // Stored for GetImageEnroll, since an exception here cannot reach the caller that is
	      // waiting.
	      globalerrors.Add(usrRstEx.Message);
            }
            waitresult.Set ();

        }

        //-------build a greyscale bitmap from the raw buffer--------
        private Bitmap CreateGreyscaleBitmap(Byte[] buffer, int width, int height)
        {
            try
            {
                // create new image
                Bitmap bitmap = new Bitmap(width, height, PixelFormat.Format8bppIndexed);

                // lock bitmap
                BitmapData bitmapData = bitmap.LockBits(new Rectangle(0, 0, width, height),
                    ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed);

                // copy image data
                Marshal.Copy(buffer, 0, bitmapData.Scan0, width * height);

                // unlock bitmap
                bitmap.UnlockBits(bitmapData);

                // get grayscale palette
                ColorPalette palette = bitmap.Palette;
                // Index i becomes grey (i,i,i), so byte 0 shows black, 128 mid grey and 255 white.
                for (int i = 0; i < 256; i++) palette.Entries[i] = Color.FromArgb(i, i, i);
                bitmap.Palette = palette;

                return bitmap;
            }
            catch (Exception e)
            {
                globalerrors.Add(e.Message+":"+e.StackTrace);
                return null;
            }
        }
    }
    /// <summary>
    /// A connected device as getScaners found it: Id is its index in the library's device list and
    /// Name the model label chosen for its type.
    /// </summary>
    public class scanner
    {
        private int _Id;
        private string _Name;
        public int Id
        {
            get { return _Id; }
            set { _Id = value; }
        }
        public string Name
        {
            get { return _Name; }
            set { _Name = value; }
        }

        public scanner(int id, string name)
        {
            _Id = id;
            _Name = name;

        }
    }

}
