// Stand-in for DirectX.Capture (microphones, a device). A microphone is a folder
// $BIOMETRIZE_DEVICES/microphone/<name>/ holding a PCM .wav file: its header gives the device's
// highest sampling rate, sample size and channels (8 kHz is the lowest), and its sound is what the
// microphone hears. Between Start and Stop the capture records that sound into Filename, as a wav
// file as long as the time recorded (at most the whole file).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace DirectX.Capture
{
    public class Filter
    {
        internal Filter(string folder) { Folder = folder; Name = Path.GetFileName(folder); }
        public string Name { get; }
        internal string Folder { get; }
    }

    public class FilterCollection : List<Filter> { }

    public class Filters
    {
        public Filters()
        {
            string root = Path.Combine(Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES") ?? "", "microphone");
            if (Directory.Exists(root))
                AudioInputDevices.AddRange(Directory.GetDirectories(root).OrderBy(d => d, StringComparer.Ordinal).Select(d => new Filter(d)));
        }

        public FilterCollection AudioInputDevices { get; } = new FilterCollection();
    }

    public class AudioCapabilities
    {
        public int MinimumSamplingRate { get; internal set; }
        public int MaximumSamplingRate { get; internal set; }
        public int MaximumSampleSize { get; internal set; }
        public int MaximumChannels { get; internal set; }
    }

    public class Capture : IDisposable
    {
        private readonly byte[] sound;
        private DateTime started;

        public Capture(Filter videoDevice, Filter audioDevice)
        {
            if (audioDevice == null) throw new ArgumentException("No audio device.");
            string wav = Directory.GetFiles(audioDevice.Folder, "*.wav").OrderBy(f => f, StringComparer.Ordinal).FirstOrDefault();
            if (wav == null) throw new ArgumentException("The audio device gives no sound.");
            sound = File.ReadAllBytes(wav);
            AudioCaps = new AudioCapabilities
            {
                MinimumSamplingRate = 8000,
                MaximumSamplingRate = BitConverter.ToInt32(sound, 24),
                MaximumChannels = BitConverter.ToInt16(sound, 22),
                MaximumSampleSize = BitConverter.ToInt16(sound, 34),
            };
            AudioSamplingRate = AudioCaps.MaximumSamplingRate;
        }

        public event EventHandler CaptureComplete;

        public AudioCapabilities AudioCaps { get; }
        public int AudioSamplingRate { get; set; }
        public short AudioSampleSize { get; set; }
        public short AudioChannels { get; set; }
        public bool Cued { get { return false; } }
        public string Filename { get; set; }
        public Control PreviewWindow { get; set; }

        public void Start() { started = DateTime.Now; }

        // Writes the sound heard since Start: the wav header with its sizes set, then that many
        // seconds of the device's samples.
        public void Stop()
        {
            int byteRate = BitConverter.ToInt32(sound, 28), blockAlign = BitConverter.ToInt16(sound, 32);
            int dataStart = 44, available = sound.Length - dataStart;
            int length = (int)Math.Min(available, (DateTime.Now - started).TotalSeconds * byteRate);
            length -= length % blockAlign;
            byte[] recorded = new byte[dataStart + length];
            Array.Copy(sound, recorded, dataStart + length);
            BitConverter.GetBytes(recorded.Length - 8).CopyTo(recorded, 4);
            BitConverter.GetBytes(length).CopyTo(recorded, 40);
            File.WriteAllBytes(Filename, recorded);
            CaptureComplete?.Invoke(this, EventArgs.Empty);
        }

        public void Dispose() { }
    }
}
