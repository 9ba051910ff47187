/*
 * Records a fixed-length voice sample from an audio input device through DirectX.Capture and
 * returns the recorded AVI file as bytes. Callers list devices with GetListAudioCapture, then call
 * GetResolutions, which builds the Capture for the chosen device and filters the preset sample
 * rates to what it supports. GetVoceSampleEnrroll then records until the 10-second timer stops the
 * capture. The CaptureComplete handler sets a shared ManualResetEvent, which releases the waiting
 * caller. The capture is disposed after each sample, so GetResolutions must run again before the
 * next recording.
 */
using DirectX.Capture;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Timers;
using System.Threading;
using System.Windows;

namespace Norratix.VoiceReader
{
    #region Variables privadas

    /// <summary>
    /// Device entry: Id is the device's position in Filters.AudioInputDevices, Nombre its name.
    /// </summary>
    public class CaptureReadersvoice
    {
        private int _id;

        public int Id
        {
            get { return _id; }
            set { _id = value; }
        }

        private string _nombre;

        public string Nombre
        {
            get { return _nombre; }
            set { _nombre = value; }
        }
    }
    /// <summary>
    /// Sample-rate entry: Id is the index into availableSamplerates, Nombre the label such as "44,1
    /// kHz".
    /// </summary>
    public class resolutionsvoice
    {
        private int _id;

        public int Id
        {
            get { return _id; }
            set { _id = value; }
        }

        private string _nombre;

        public string Nombre
        {
            get { return _nombre; }
            set { _nombre = value; }
        }
    }

    #endregion
    
    public class CalrilixVoiceCapture : IDisposable
    {

        #region Varable
        #region listas
        /// <summary>
        /// Labels use a comma decimal separator; a label's position in this list is the index
        /// GetVoceSampleEnrroll takes.
        /// </summary>
        private List<string> availableSamplerates;

        #endregion

        #region logicas
        private DirectX.Capture.Capture _Capture;
        /// <summary>
        /// Set by OnCaptureComplete on the event thread and awaited by GetVoceSampleEnrroll.
        /// </summary>
        private ManualResetEvent resetSample;
        #endregion
        
        #region listas
        private List<CaptureReadersvoice> AudioDevicesnames;
        private List<resolutionsvoice> AudioFrecuencySample;
        private int _timeout;


        #endregion
        
        #region timers
        private System.Timers.Timer timerout;
        private System.Timers.Timer timeSample;
        #endregion
        #endregion

        #region funcones
        #region auxiliares

        private void loadAudioDevice()
        {
        }


        #endregion


        #region publicas

        public int Timeout
        {
            get { return _timeout; }
            set { _timeout = value; }
        }

        #endregion

        #endregion

        #region GarbageCollector

        private Filters _Filters = null;

        private Filter audioDevice = null;


        private bool disposed = false;

        public CalrilixVoiceCapture()
        {

            _Filters = new Filters();
            resetSample = new ManualResetEvent(false);

            AudioFrecuencySample = new List<resolutionsvoice>();
          
            availableSamplerates = new List<string>();
            availableSamplerates.Add("8 kHz");
            availableSamplerates.Add("11,025 kHz");
            availableSamplerates.Add("22,05 kHz");
            availableSamplerates.Add("32 kHz");
            availableSamplerates.Add("44,1 kHz");
            availableSamplerates.Add("48 kHz");


            AudioDevicesnames = new List<CaptureReadersvoice>();

            timerout = new System.Timers.Timer();
            timerout.Elapsed += new ElapsedEventHandler(timerout_Elapsed);


            timeSample = new System.Timers.Timer();
            timeSample.Elapsed += new ElapsedEventHandler(timeSample_Elapsed);
            // 10000 ms sets the recording length to ten seconds; Enabled followed by Stop leaves
            // the timer idle until GetVoceSampleEnrroll starts it.
            timeSample.Interval = 10000;
            timeSample.Enabled = true;
            timeSample.Stop();
        }

        private void timeSample_Elapsed(object sender, ElapsedEventArgs e)
        {
            // Stopping first makes the timer fire once per sample.
            timeSample.Stop();
            // Ends the recording; _Capture must still exist here, so disconnect runs only after
            // the wait is released.
            _Capture.Stop();
        }


        public List<CaptureReadersvoice> GetListAudioCapture()
        {
            // Rebuilt on every call, so ids always match the current device order.
            AudioDevicesnames = new List<CaptureReadersvoice>();
            Filter f;
            for (int i = 0; i < _Filters.AudioInputDevices.Count; i++)
            {
                f = _Filters.AudioInputDevices[i];
                AudioDevicesnames.Add(new CaptureReadersvoice { Nombre = f.Name, Id = i });
            }
            return AudioDevicesnames;
        }


        public DirectX.Capture.Filter getDev(int id)
        {
            // Ids equal their index in the list filled by GetListAudioCapture, so that list must
            // be loaded first; otherwise nothing is found.
            int finx = AudioDevicesnames.FindIndex(fi => fi.Id==id);
            if (finx >-1)
            {
                // If the id is not found, the previously selected device (null at first) is
                // returned unchanged.
                audioDevice = _Filters.AudioInputDevices[finx];
            }
            return audioDevice;
        }

        public List<resolutionsvoice> GetResolutions(int id)
        {

            // A null video device gives an audio-only capture on the selected input.
            _Capture = new Capture(null, getDev(id));


            _Capture.CaptureComplete += new System.EventHandler(OnCaptureComplete);
            int SelectedSamplerate = _Capture.AudioSamplingRate;

            int MinimumSamplingRate = _Capture.AudioCaps.MinimumSamplingRate;
            int MaximumSamplingRate = _Capture.AudioCaps.MaximumSamplingRate;

            // The rates of this device only.
            AudioFrecuencySample = new List<resolutionsvoice>();

            for (int i = 0; i < availableSamplerates.Count; i++)
            {
                string[] samplesRate = availableSamplerates[i].Split(' ');
                // Parsing with es-ES reads the comma as a decimal point: "11,025" gives 11.025,
                // times 1000 is 11025 Hz; "22,05" gives 22050.
                int sampleCount = (int)(double.Parse(samplesRate[0], new CultureInfo("es-ES")) * 1000);

                // Keeps rates inside the device's inclusive range; e.g. with min 8000 and max
                // 44100, the 48 kHz entry is dropped.
                if (MinimumSamplingRate <= sampleCount && !(sampleCount > MaximumSamplingRate))
                {

                    AudioFrecuencySample.Add(new resolutionsvoice() { Nombre = string.Format("{0}", availableSamplerates[i]), Id = i });
                    
                }
            }

            return AudioFrecuencySample;
        }




        private void OnCaptureComplete(object sender, EventArgs e)
        {
            resetSample.Set(); 
        }


        private void timerout_Elapsed(object sender, ElapsedEventArgs e)
        {
        }
        /// <summary>
        /// AudioSampleRate is an index into availableSamplerates, as in resolutionsvoice.Id, not a
        /// rate in Hz. It returns null when GetResolutions has not created a capture.
        /// </summary>
        public byte[] GetVoceSampleEnrroll(int AudioSampleRate, out List<string> Exceptions, out byte[] imageshortresult)
        {
            // The sample is written to the process's current directory and read back from there.
            string pathAVI = Environment.CurrentDirectory + "\\AudioSample.avi";
            imageshortresult = null;

            Exceptions = new List<string>();
            if (_Capture != null)
            {
                // Clearing the event before starting keeps a signal from an earlier capture from
                // releasing the wait at once.
                resetSample.Reset();
                string[] samplesRate = availableSamplerates[AudioSampleRate].Split(' ');

                _Capture.AudioSamplingRate = (int)(double.Parse(samplesRate[0], new CultureInfo("es-ES")) * 1000);
                // Uses the device's largest sample size and channel count.
                _Capture.AudioSampleSize = (short)_Capture.AudioCaps.MaximumSampleSize;
                _Capture.AudioChannels = (short)_Capture.AudioCaps.MaximumChannels;
                if (!_Capture.Cued) _Capture.Filename = pathAVI;
                _Capture.PreviewWindow = null;
                // The timer starts before the capture so the ten-second limit covers the whole
                // recording.
                timeSample.Start();
                _Capture.Start();
                // Blocks the caller until CaptureComplete fires.
                resetSample.WaitOne();
               



                // The capture is released before the file is opened for reading.
                disconnect();

               
                using (FileStream fileStream = new FileStream(pathAVI, FileMode.Open, FileAccess.Read))
                {
                    // The whole file is loaded into one array.
                    byte[] buff = new byte[fileStream.Length];
                    fileStream.Read(buff, 0, (int)fileStream.Length);
                    return buff;
                }
            }
            return null;
        }
        /// <summary>
        /// Safe to call repeatedly: _Capture is nulled after disposal, so later calls do nothing.
        /// </summary>
        public void disconnect()
        {
            if (_Capture != null)
            {
                _Capture.Dispose();
                _Capture = null;
            }

        }


        public void Dispose()
        {
            // Dispose of the managed and unmanaged 
            // resources used.
            Dispose(true);

            // Tell the garbage collector not to
            // call the finalizer because all
            // unmanaged resources have been
            // released.
            GC.SuppressFinalize(this);
        }


        ~CalrilixVoiceCapture()
        {

            Dispose(false);
        }


        /// <summary>
        /// This only marks the instance as disposed; the capture object is released by disconnect.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // If disposing equals false, the method 
            // has been called by the runtime from 
            // inside the finalizer and you should 
            // not reference other objects. Only 
            // unmanaged resources can be disposed.

            // Check to see if Dispose has already been called.
            if (!this.disposed)
            {
            }
            disposed = true;



        }

        #endregion
    }
}
