/*
 * Captures a fingerprint through a native scanner library and returns the image as BMP bytes. A
 * caller first reads DeviceConnected, which stops any running scan, connects and sets the flag
 * that GetImageEnrroll requires. GetImageEnrroll resets state, starts two timers and calls the
 * native ScanThread, then reads temp.bmp from the current directory. A 100 ms timer stops the scan
 * once that file exists, while a timeout timer stops it and records an error after the configured
 * wait. After a capture or a failure the flag is cleared, so each capture needs a fresh
 * DeviceConnected read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Timers;
using System.Drawing;
using System.IO;
using System.Drawing.Imaging;

namespace Calrilix.FingerReaderF
{
    public class ReaderCalrilix : IDisposable
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public ReaderCalrilix()
        {
            // TimerFoundImage polls for the captured file, and timerout bounds the whole capture.
            TimerFoundImage = new Timer();
            timerout = new Timer();
            TimerFoundImage.Elapsed += new ElapsedEventHandler(TimerFoundImage_Elapsed);
            timerout.Elapsed += new ElapsedEventHandler(timerout_Elapsed);
            reset();
        }

       
        [DllImport("FutronicInterop.dll")]
        private static extern int fnFutronicInteropConnect();
        [DllImport("FutronicInterop.dll")]
        private static extern void ScanThread();
        [DllImport("FutronicInterop.dll")]
        private static extern int StopThread();
        [DllImport("FutronicInterop.dll")]
        private static extern int fnFutronicInteropDisConnect();



     
        /// <summary>
        /// Set true only by the getter on a zero connect result or through the setter.
        /// GetImageEnrroll clears it after a capture or an exception.
        /// </summary>
        private bool _DeviceConnected= false;
        /// <summary>
        /// Check if Device is connected
        /// </summary>
        public bool DeviceConnected
        {
            get
            {
                // Any running scan is stopped before a connect is tried. A nonzero result leaves
                // the flag as it was, so an earlier success still reads true.
                StopThread();
                int r = fnFutronicInteropConnect();

                if (r == 0)
                {
                    _DeviceConnected = true;
                }

                return _DeviceConnected;
            }
            set
            {
                _DeviceConnected = value;
            }

        }

        private List<string> errors;
        public object tm_Elapsed { get; set; }

        private Timer TimerFoundImage;
        private Timer timerout;
        /// <summary>
        /// Milliseconds; 10000 until timeout is assigned.
        /// </summary>
        private int _timeout = 10000;
        public int timeout
        {
            set
            {
                // Value is taken in seconds and stored in milliseconds, e.g. 15 becomes 15000. Until
                // this is set the wait is 10 seconds.
                _timeout = value * 1000;
            }
        }



        private void reset()
        {
            // Enabling and then stopping leaves each timer configured but idle. timerout takes
            // _timeout only here, so a new timeout value applies from the next reset.
            TimerFoundImage.Interval = 100;
            TimerFoundImage.Enabled = true;
            TimerFoundImage.Stop();
            timerout.Interval = _timeout;
            timerout.Enabled = true;
            timerout.Stop();
            errors = new List<string>();
            File.Delete(Environment.CurrentDirectory + "\\temp.bmp");
        }






        /// <summary>
        /// Actions when timeout elapsed
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void timerout_Elapsed(object sender, ElapsedEventArgs e)
        {
            StopThread();
            // The caller sees this message only through the Exceptions copy made in
            // GetImageEnrroll.
            errors.Add("Tiempo de espera agotado para capturar la Huella.");
            timerout.Stop();
        }

        /// <summary>
        /// Get Image to add to the Subject
        /// </summary>
        /// <param name="Exceptions"></param>
        /// <returns></returns>
        public byte[] GetImageEnrroll(out List<string> Exceptions)
        {
            reset();//Reset the Status of the functions


            Exceptions = new List<string>();
            byte[] foto = null;
            TimerFoundImage.Start();//Activate Timer of the Image Finger print
            timerout.Start();//Activate timer

            File.Delete(Environment.CurrentDirectory + "\\temp.bmp");//Delete any previous image

            try
            {
                // If DeviceConnected was not read first, no scan runs, foto stays null and
                // Exceptions gets the errors list just emptied by reset.
                if (_DeviceConnected)
                {
                    ScanThread();//Scanning


                    // The bytes are loaded into a MemoryStream first, so the Image does not hold
                    // temp.bmp open and the delete below can succeed. If the file is absent,
                    // ReadAllBytes throws and the catch handles it.
                    Image finalimage = Image.FromStream(new MemoryStream(File.ReadAllBytes(Environment.CurrentDirectory + "\\temp.bmp")));
                    using (var ms = new MemoryStream())
                    {
                        finalimage.Save(ms, ImageFormat.Bmp);
                        foto = ms.ToArray();
                        ms.Close();
                        ms.Dispose();
                    }
                    finalimage.Dispose();

                    File.Delete(Environment.CurrentDirectory + "\\temp.bmp");//Delete the image that taked
                    StopThread();
                    // Clearing the flag forces a fresh DeviceConnected read before the next
                    // capture.
                    _DeviceConnected = false;
                    return foto;
                }

                Exceptions = errors.ToList();
            }
            catch (Exception)
            {

                // Any exception in the try block lands here, including a missing temp.bmp after
                // ScanThread returns.
                errors.Add("Lectora ocupada");
                Exceptions = errors.ToList();
                _DeviceConnected = false;
            }



            // Null is returned on both the not-connected path and the exception path.
            return foto;
        }

        /// <summary>
        /// Stops the scan once the image file exists
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void TimerFoundImage_Elapsed(object sender, ElapsedEventArgs e)
        {
            // This runs every 100 ms while capturing; the first time the file is seen, the scan is
            // stopped and polling ends.
            if (File.Exists(Environment.CurrentDirectory + "\\temp.bmp"))
            {
                StopThread();
                TimerFoundImage.Stop();

            }
        }


        #region Dispose

        private bool disposed = false;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only marks the instance disposed, and repeated calls return early.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (this.disposed)
                return;

            if (disposing)
            {
            }
            this.disposed = true;
        }
        ~ReaderCalrilix()
        {
            Dispose(false);
        }
        #endregion
    }
}
