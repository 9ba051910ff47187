// Stand-in for AForge.Video.DirectShow (cameras, a device). A camera is a folder
// $BIOMETRIZE_DEVICES/camera/<name>/; the image file in it is what the camera sees. It offers that
// image's size and half of it, and while running it delivers the image, scaled to the chosen
// resolution, about ten times a second. With no image it delivers nothing.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using AForge.Video;

namespace AForge.Video.DirectShow
{
    public static class FilterCategory
    {
        public static readonly Guid VideoInputDevice = new Guid("860BB310-5D01-11D0-BD3B-00A0C911CE86");
    }

    public class FilterInfo
    {
        internal FilterInfo(string folder) { MonikerString = folder; Name = Path.GetFileName(folder); }
        public string Name { get; }
        public string MonikerString { get; }
    }

    public class FilterInfoCollection : List<FilterInfo>
    {
        /// <summary>
        /// Lists the folders under the camera root for the video input category and nothing for any
        /// other category, where AForge enumerates DirectShow devices.
        /// </summary>
        public FilterInfoCollection(Guid category)
        {
            string root = Path.Combine(Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES") ?? "", "camera");
            if (category == FilterCategory.VideoInputDevice && Directory.Exists(root))
                AddRange(Directory.GetDirectories(root).OrderBy(d => d, StringComparer.Ordinal).Select(d => new FilterInfo(d)));
        }
    }

    /// <summary>
    /// AForge's VideoCapabilities also gives frame rates and bit count; this stub holds only the
    /// frame size.
    /// </summary>
    public class VideoCapabilities
    {
        internal VideoCapabilities(Size frameSize) { FrameSize = frameSize; }
        public Size FrameSize { get; }
    }

    public class VideoCaptureDevice : IVideoSource
    {
        private readonly string folder;
        private Thread thread;
        private volatile bool stopping;

        public VideoCaptureDevice(string deviceMoniker) { folder = deviceMoniker; }

        public event NewFrameEventHandler NewFrame;

        public VideoCapabilities VideoResolution { get; set; }

        private string ImageFile()
        {
            return Directory.Exists(folder) ? Directory.GetFiles(folder).OrderBy(f => f, StringComparer.Ordinal).FirstOrDefault() : null;
        }

        private static Bitmap Load(string file)
        {
            return new Bitmap(new MemoryStream(File.ReadAllBytes(file)));
        }

        public VideoCapabilities[] VideoCapabilities
        {
            get
            {
                string file = ImageFile();
                if (file == null) return new VideoCapabilities[0];
                using (Bitmap image = Load(file))
                    return new[] { new VideoCapabilities(image.Size), new VideoCapabilities(new Size(image.Width / 2, image.Height / 2)) };
            }
        }

        public bool IsRunning { get { return thread != null && thread.IsAlive; } }

        /// <summary>
        /// AForge throws ArgumentException here on an empty moniker; this stub starts with any
        /// string.
        /// </summary>
        public void Start()
        {
            if (IsRunning) return;
            stopping = false;
            thread = new Thread(Run) { IsBackground = true };
            thread.Start();
        }

        private void Run()
        {
            while (!stopping)
            {
                string file = ImageFile();
                if (file != null)
                {
                    using (Bitmap image = Load(file))
                    using (Bitmap frame = VideoResolution == null ? new Bitmap(image) : new Bitmap(image, VideoResolution.FrameSize))
                        NewFrame?.Invoke(this, new NewFrameEventArgs(frame));
                }
                Thread.Sleep(100);
            }
        }

        public void SignalToStop() { stopping = true; }
        public void WaitForStop() { if (thread != null) thread.Join(); }
        public void Stop() { SignalToStop(); WaitForStop(); }
    }
}
