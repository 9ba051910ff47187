using System;
using System.Collections.Generic;
using obsanor.STPadLibNet; 

namespace Calrilix.Signpad
{
    public class Signpad
    {

        private enum ProcessState
        {
            Start,            // state that come to play after resetting the process
            Terms,            // A moment to click the 'Continue' Button for displaying the sign area.
            Capturing,        // display is ready to "capture" the signature
            Stopped,          // state after stopping the current signing process
        }

        private System.Timers.Timer trCheckSignStatus = new System.Timers.Timer();
        private STPadLib _stPad = new STPadLib();
        private SignPad[] _signPads = null;
        private DisplayTarget _storeIdSigning = (DisplayTarget)(-1);
        private DisplayTarget _storeIdOverlay = (DisplayTarget)(-1);
        private ProcessState _processState = ProcessState.Start;

        private int _buttonCancelId = -1;
        private int _buttonRetryId = -1;
        private int _buttonConfirmId = -1;

        private System.String signaturepoint = "";
        private System.String pathResources = System.Environment.CurrentDirectory + "\\";

        System.Threading.ManualResetEvent rs = new System.Threading.ManualResetEvent(false);

        public Signpad(System.String path)
        {
            if (path != "")
            {
                pathResources = path;
            }

            // The timer stays stopped until pen data arrives. After that it acts as an idle
            // timeout: 15000 ms with no new points ends the wait.
            trCheckSignStatus.Elapsed += TrCheckSignStatus_Elapsed;
            trCheckSignStatus.Enabled = true;
            trCheckSignStatus.Stop();
            trCheckSignStatus.Interval = 15000;

            _stPad.DeviceDisconnected += STPad_DeviceDisconnected;
            _stPad.SensorHotSpotPressed += STPad_SensorHotSpotPressed;
            _stPad.SignatureDataReceived += STPad_SignatureDataReceived;

            _stPad.ControlAppName = "BimetrizeSign";
        }

        private void TrCheckSignStatus_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Ending the wait this way saves no file. If confirm was not pressed, GetSignImage
            // returns null.
            rs.Set();
        }

        public SignPad getDevice(int index)
        {
            return GetSignDevicesConncetd().Find(fi => fi.Id == index);
        }

        private void openDevice(int index)
        {
            try
            {
                _stPad.DeviceOpen(index, true);
            }
            catch (System.Exception e)
            {
                throw new System.Exception("No se pudo abrir el dispositivio ", e);
            }
        }

        private void closeDevice(int index)
        {
            try
            {
                _stPad.DeviceClose(index);
            }
            catch (STPadException e)
            {
                if (e.ErrorCode != -5 || e.ErrorCode == -22)
                    throw new System.Exception("No se pudo cerrar el dispositivo", e);
            }
        }


        private DisplayTarget SetTarget(DisplayTarget target)
        {
            return _stPad.DisplaySetTarget(target);
        }

        public byte[] GetSignImage(int index)
        {
            // Returns a byte array containing a BMP image of the signature or null if the signature was cancelled.

            byte[] image = null;
           

            // Removing any file left by an earlier call makes sure the file check at the end only
            // sees an image saved by this session's confirm, so a cancel or a timeout returns
            // null.
            System.IO.File.Delete(pathResources + "\\Signature.bmp");
            // The event is set by cancel, confirm or the idle timer. It has to be reset here, or
            // the WaitOne below would return at once after a previous session.
            rs.Reset();

            _buttonCancelId = -1;
            _buttonRetryId = -1;
            _buttonConfirmId = -1;

            signaturepoint = "";

            // The device is looked up by its enumeration index. An index with no match gives null,
            // so the pad is never opened and the method returns null. No connected pads at all
            // makes the lookup throw.
            SignPad sp = getDevice(index);

            if (sp != null)
            {
                openDevice(index);
                try
                {

                    _stPad.SensorSetPenScrollingEnabled(false);

                    _stPad.DisplayErase();                // Display in the default display page all background color according to the precision determined by the function display.DrawSetBackground()
                    _stPad.SensorClearHotSpots();         // Clear defined hotspots of the underlaying sensor input device.

                    _stPad.DeviceSetLed(LedColorFlag.LedFlagGreen);

                    // Only when this is true is drawing sent to the display store first. It is then
                    // switched to the main display and copied from the store.
                    if (sp.FastConnection)
                    {
                        SetTarget(DisplayTarget.DisplayStore);      // Switch the display graphical output to the Display-Store given by the parameter "target"
                  
                    }

                    System.Drawing.Bitmap bmp = null;
                    // Only Sigma has a background bitmap. The other models throw here, so the
                    // per-model values further down are only reached for Sigma.
                    switch (sp.PadModel)
                    {
                        case SignPad.padModel.Sigma:

                            bmp = Calrilix.Signpad.Properties.Resources.Capture_Sigma;
                            break;

                        case SignPad.padModel.Omega:

                        case SignPad.padModel.Gamma:

                        case SignPad.padModel.Delta:

                        case SignPad.padModel.Alpha:

                            throw new System.Exception("Dispositivo no soportado.");
                    }

                    _stPad.DisplaySetImage(0, 0, bmp);   // captura de firma

                    int left = 0;
                    int top = 0;
                    int width = 0;
                    int height = 0;

                    // Sets target Display-Store:
                    //		Main display store

                    SetTarget(DisplayTarget.DisplayMain);

                    _stPad.DisplaySetImageFromStore(DisplayTarget.DisplayStore);                 // Buffered drawing operations in the Display-Store will be copied to the Default-Display in addition to the background colour

               
                    left = 0;
                    top = 0;
                    height = 0;
                    width = 0;

                    // The signing area starts below the button row, for example at y 50 on Sigma and y
                    // 100 on Omega, Gamma and Delta.
                    switch (sp.PadModel)
                    {
                        case SignPad.padModel.Sigma:
                            top = 50;
                            break;
                        case SignPad.padModel.Omega:
                            top = 100;
                            break;
                        case SignPad.padModel.Gamma:
                            top = 100;
                            break;
                        case SignPad.padModel.Delta:
                            top = 100;
                            break;
                        case SignPad.padModel.Alpha:
                            left = 90;
                            top = 600;
                            // Alpha
                            width = 590;
                            height = 370;
                            break;
                    }

                    // Only Alpha gets an explicit width and height here; the other models pass 0 for
                    // both.
                    _stPad.SensorSetSignRect(left, top, width, height);           // Sets signing area of the connected device's display or default display in the connected device's resolution

                    // Create button for cancel.                 
                    switch (sp.PadModel)
                    {
                        case SignPad.padModel.Sigma:
                            // cancel
                            left = 12;
                            top = 9;
                            width = 85;
                            height = 33;
                            break;
                        case SignPad.padModel.Omega:
                        case SignPad.padModel.Gamma:
                            // cancel
                            left = 24;
                            top = 18;
                            width = 170;
                            height = 66;
                            break;
                        case SignPad.padModel.Delta:
                            // cancel
                            left = 150;
                            top = 18;
                            width = 170;
                            height = 66;
                            break;
                        case SignPad.padModel.Alpha:
                            // abort button
                            left = 30;
                            top = 30;
                            width = 80;
                            height = 80;
                            break;
                    }

                    // Setup hot spot for cancel button                 
                    _buttonCancelId = _stPad.SensorAddHotSpot(left, top, width, height);

                    // Create button for retry.                 
                    switch (sp.PadModel)
                    {
                        case SignPad.padModel.Sigma:
                            // retry
                            left = 117;
                            break;
                        case SignPad.padModel.Omega:
                            // retry
                            left = 234;
                            break;
                        case SignPad.padModel.Gamma:
                            // retry
                            left = 315;
                            break;
                        case SignPad.padModel.Delta:
                            // retry
                            left = 555;
                            break;
                        case SignPad.padModel.Alpha:
                            // retry
                            left = 344;
                            break;
                    }

                    // Setup hot spot for retry button 
                    _buttonRetryId = _stPad.SensorAddHotSpot(left, top, width, height);

                    // Create button for OK.
                    switch (sp.PadModel)
                    {
                        case SignPad.padModel.Sigma:
                            // OK
                            left = 222;
                            break;
                        case SignPad.padModel.Omega:
                            // OK
                            left = 444;
                            break;
                        case SignPad.padModel.Gamma:
                            // OK
                            left = 605;
                            break;
                        case SignPad.padModel.Delta:
                            // OK
                            left = 960;
                            break;
                        case SignPad.padModel.Alpha:
                            // OK
                            left = 658;
                            break;
                    }
                    

                    // Setup hot spot for OK button 
                    _buttonConfirmId = _stPad.SensorAddHotSpot(left, top, width, height);

                    // The state is set only after capture has started. The caller's thread then blocks
                    // until a hotspot handler or the idle timer sets the event.
                    _stPad.SignatureStart();

                    _processState = ProcessState.Capturing;

                    // Nothing here bounds the wait before the first pen point arrives, because the
                    // timer is only started from the signature data handler.
                    rs.WaitOne();
                    _stPad.DeviceSetLed(default(LedColorFlag));
                }
                finally
                {
                    // The device is closed on every way out: confirm, cancel, idle timeout, an
                    // unsupported model or a failing pad call.
                    closeDevice(index);
                    trCheckSignStatus.Stop();
                }
            }

            if (System.IO.File.Exists(pathResources + "\\Signature.bmp"))
            {
                using (System.IO.MemoryStream ms = new System.IO.MemoryStream())
                {
                    // The file is re-encoded into memory and the bitmap is disposed. The returned
                    // bytes are a BMP copy that does not depend on the file.
                    System.Drawing.Bitmap bmpfirma = (System.Drawing.Bitmap)System.Drawing.Image.FromStream(new System.IO.MemoryStream(System.IO.File.ReadAllBytes(pathResources + "\\Signature.bmp")));
                    bmpfirma.Save(ms, System.Drawing.Imaging.ImageFormat.Bmp);
                    image = ms.ToArray();
                    bmpfirma.Dispose();
                }
            }

            return image;
        }       

        /// <summary>
        /// Pads are listed by enumeration index, and that index becomes the SignPad Id. An empty
        /// list never comes back, because zero devices throws.
        /// </summary>
        public List<SignPad> GetSignDevicesConncetd()
        {
            List<SignPad> devicesConnected = new List<SignPad>();
            int deviceCount = _stPad.DeviceGetCount();

            if (deviceCount > 0)
            {
                for (int i = 0; i < deviceCount; i++)
                {
                    string serial = "";
                    int type = -1;

                    _stPad.DeviceGetInfo(ref serial, ref type, i);
                    devicesConnected.Add(new SignPad(i) { SerialNumber = serial, PadType = type });

                }
            }
            else
            {
                throw new System.Exception("No se encontraron dispositivos de firma conectados");
            }

            return devicesConnected;
        }

        private void STPad_SignatureDataReceived(object sender, SignatureDataReceivedEventArgs e)
        {
            // Stopping and then starting again restarts the full 15 second interval on every
            // point. The wait therefore ends 15 s after the last pen movement, not after the
            // first.
            trCheckSignStatus.Stop();
            trCheckSignStatus.Start();
            signaturepoint = System.String.Format("x: {0} (Sensor) / {1} (Display)\ny: {2} (Sensor) / {3} (Display)\nPressure: {4}\nTimestamp: {5}\n\n", e.xPos, _stPad.SignatureScaleToDisplay(e.xPos), e.yPos, _stPad.SignatureScaleToDisplay(e.yPos), e.pressure, e.timestamp);
        }

        private void STPad_SensorHotSpotPressed(object sender, SensorHotSpotPressedEventArgs e)
        {
            // Check the hotSpotIds in order to determine, which hotspot was pressed.
            if (e.hotSpotId == _buttonCancelId)
            {
                cancel();
            }
            else if (e.hotSpotId == _buttonRetryId)
            {
                retry();
            }
            else if (e.hotSpotId == _buttonConfirmId)
            {
                confirm();
            }
        }

        private void cancel()
        {
            try
            {
                // Cancels a signature drawing and/or resets the current display content to the last initial view, so that the current display content becomes re-editable.
                if (_stPad.SignatureState)
                    _stPad.SignatureCancel();
                else
                {
                    // display not in editable mode
                    _stPad.SensorSetPenScrollingEnabled(false);
                    _stPad.DisplayErase();
                }

                // Clears defined hotspots of the underlaying sensor input device.
                _stPad.SensorClearHotSpots();
                // The ids are set to -1 so that stale hotspot ids cannot match a later press.
                _buttonCancelId = -1;
                _buttonRetryId = -1;
                _buttonConfirmId = -1;
            }
            catch (STPadException e)
            {
                throw new System.Exception("Error al cancelar la operación", e);
            }

            _processState = ProcessState.Start;
            // Setting the event without saving a file makes GetSignImage return null.
            rs.Set();
        }

        private void retry()
        {
            try
            {
                // Resets the current display content to the last initial view, so that the current display content is re-editable
                _stPad.SignatureRetry();
            }
            catch (STPadException e)
            {
                throw new System.Exception("Error al reintentar la operación", e);
            }
        }

        // Check the amount of points during the signature process. You will get too few points by signing to fast.
        private void CheckForValidSignature(int pointCount)
        {
            // If the sample rate mode is not one of the listed ones, the maximum value makes the
            // duration near zero, so any point count is rejected.
            float fSampleRate = float.MaxValue;   // init with maximum value
            try
            {
                switch (_stPad.SensorGetSampleRateMode())
                {
                    case SampleRate.StPadSampleRate125Hz:
                        fSampleRate = 125.0f;
                        break;
                    case SampleRate.StPadSampleRate250Hz:
                        fSampleRate = 250.0f;
                        break;
                    case SampleRate.StPadSampleRate280Hz:
                        fSampleRate = 280.0f;
                        break;
                    case SampleRate.StPadSampleRate500Hz:
                        fSampleRate = 500.0f;
                        break;
                }
            }
            catch (STPadException e)
            {
                throw new System.Exception("Error al en la operación", e);
            }

            try
            {
                // prevent extremly fast signing by using test for a minimum signing duration
                if (pointCount / fSampleRate > 0.2f)
                {
                    signaturepoint = System.String.Format("{0} points succesfully captured.", pointCount);

                    int left; int top; int right; int bottom;
                    _stPad.SignatureGetBounds(out left, out top, out right, out bottom, 0);
                }
                else
                {
                    // This throw ends confirm before the hotspots are cleared, the file is saved
                    // or the event is set, so the wait goes on.
                    throw new System.Exception(System.String.Format("Esta no es una firma valida solo tiene {0} puntos capturados.", pointCount));
                }
            }
            catch (STPadException e)
            {
                throw new System.Exception("Error al en la operación", e);
            }
        }

        private void confirm()
        {
            try
            {
                // Check signature validity
                int nSignaturePointCount = _stPad.SignatureConfirm();
                CheckForValidSignature(nSignaturePointCount);

                _stPad.SensorClearHotSpots();


                // Save captured signature as image file:
                int fSignWidth = 300;
                int left = 0;
                int top = 0;
                int scale = 0;
                
                
                System.Drawing.Color col = System.Drawing.Color.Black;

                // The file written here is the only result GetSignImage reads back. Its path must
                // match the one GetSignImage deletes and checks.
                _stPad.SignatureSaveAsFileEx(pathResources + "\\Signature.bmp", fSignWidth, left, top, System.Drawing.Imaging.ImageFormat.Bmp, scale, col, 0);

                _processState = ProcessState.Start;
            }
            catch (STPadException e)
            {
                throw new System.Exception("Error al confirmar la firma la operación", e);
            }
            // The event is set only after the save, so GetSignImage finds the file once WaitOne
            // returns.
            rs.Set();
        }
        void STPad_DeviceDisconnected(object sender, DeviceDisconnectedEventArgs e)
        {
            System.Console.WriteLine("Dispositivo abierto " + e.index);
            // A pad that goes away ends the wait; no file is saved, so GetSignImage returns null.
            rs.Set();
        }       
    }
}
