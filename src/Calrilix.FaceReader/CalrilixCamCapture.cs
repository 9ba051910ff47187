/*
 * Enumerates DirectShow video input devices, lists a chosen device's frame sizes and grabs one
 * still frame as JPEG bytes. The expected order is GetListVideoCapture, then GetResolutions (or
 * getDev) with an Id from that list, then Getimagenrroll with an index from the resolution list.
 * The device collection, the selected device and the capability array are fields set by the
 * earlier calls and read by the later ones. A capture starts a fresh VideoSourcePlayer, polls for
 * a frame up to Timeout times, stops the source, and returns the full frame plus a small cropped
 * version.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AForge.Controls;
using AForge.Video;
using AForge.Video.DirectShow;
using System.Drawing;
using System.Threading;
using System.Timers;
using System.Drawing.Imaging;

namespace Calrilix.FaceReader
{
    public class CalrilixCamCapture : IDisposable
    {
        private System.Timers.Timer timerout;
        /// <summary>
        /// Number of one-second polls Getimagenrroll makes; zero or a negative value means no poll
        /// is made and the timeout path is taken.
        /// </summary>
        private int _timeout;
        public int Timeout
        {
            get
            {
                return _timeout;
            }
            set
            {
                _timeout = value;
            }
        }
        private VideoCaptureDevice videoDevice;
        private VideoCapabilities[] videoCapabilities;
        private VideoCapabilities[] snapshotCapabilities;
        private FilterInfoCollection videoDevices;
        /// <summary>
        /// Each entry's Id equals its index in videoDevices, so getDev can map an Id back to a
        /// moniker by list position.
        /// </summary>
        private List<CaptureReaders> VideoDevicesnames;
        private List<resolutions> videoresolution;
        private VideoSourcePlayer videoSourcePlayer;
        private bool disposed = false;

        public CalrilixCamCapture()
        {
            videoresolution = new List<resolutions>();
            videoSourcePlayer = new VideoSourcePlayer();
            VideoDevicesnames = new List<CaptureReaders>();
            videoCapabilities = null;
            timerout = new System.Timers.Timer();
        }

        public List<CaptureReaders> GetListVideoCapture()
        {
            // Re-enumerates on every call and replaces the collection that getDev indexes into, so
            // Ids hold only until the next call.
            videoDevices = new FilterInfoCollection(FilterCategory.VideoInputDevice);
            this.VideoDevicesnames = new List<CaptureReaders>();
            if (this.videoDevices.Count > 0)
            {
                for (int i = 0; i < this.videoDevices.Count; i++)
                {
                    this.VideoDevicesnames.Add(new CaptureReaders { Nombre = this.videoDevices[i].Name, Id = i });
                }
            }
            return VideoDevicesnames;
        }

        public VideoCaptureDevice getDev(int id)
        {
            // If the Id is not found, the previously selected device, possibly null, is returned
            // unchanged.
            int fiv = this.VideoDevicesnames.FindIndex(fi => fi.Id == id);

            if (fiv > -1)
            {
                this.videoDevice = new VideoCaptureDevice(videoDevices[fiv].MonikerString);
            }
            return videoDevice;
        }

        public List<resolutions> GetResolutions(int id)
        {
            VideoCaptureDevice device = this.getDev(id);
            this.videoCapabilities = null;
            this.videoresolution = new List<resolutions>();

            // Each entry's Id is its index in this array, which Getimagenrroll uses to set the
            // resolution; e.g. a 640x480 capability at index 0 becomes Nombre "640 x 480", Id 0.
            this.videoCapabilities = this.videoDevice.VideoCapabilities;

            for (int i = 0; i < videoCapabilities.Length; i++)
            {
               this.videoresolution.Add(new resolutions() { Nombre = string.Format("{0} x {1}", videoCapabilities[i].FrameSize.Width, videoCapabilities[i].FrameSize.Height), Id = i });
            }
            return videoresolution;
        }

        public byte[] Getimagenrroll(int VideoResolution, out List<string> Exceptions, out byte[] imageshortresult)
        {
            this.videoSourcePlayer = new VideoSourcePlayer();
            imageshortresult = null;
            Exceptions = new List<string>();
            if (this.videoDevice != null)
            {
                if (this.videoCapabilities != null && this.videoCapabilities.Length > 0)
                {
                    // A negative index keeps the device's current resolution.
                    if (VideoResolution > -1)
                    {
                        videoDevice.VideoResolution = videoCapabilities[VideoResolution];
                    }
                }
                this.videoSourcePlayer.VideoSource = this.videoDevice;
                videoSourcePlayer.Start();
                System.Drawing.Image im = null;
                // Blocks the caller until a frame arrives, polling once a second for at most
                // Timeout seconds.
                int waited = 0;
                // Because waited is incremented inside the test, Timeout 3 allows at most three
                // polls, each followed by a one-second sleep.
                while (im == null && waited++ < _timeout)
                {
                    im = videoSourcePlayer.GetCurrentVideoFrame();
                    Thread.Sleep(1000);
                    videoSourcePlayer.Refresh();
                }
                // The source is stopped before the result is checked, so the device is released on
                // both the success and the timeout path.
                disconnect();
                videoSourcePlayer.Dispose();
                if (im == null)
                {
                    Exceptions.Add("Tiempo de espera agotado para capturar la foto.");
                    return null;
                }


                using (var stream = new MemoryStream())
                {
                    System.Drawing.Bitmap im2;
                    // The frame is scaled to 320x240 whatever its aspect, then cut to the 200x200
                    // square spanning x 80 to 280 and y 20 to 220; this goes out through
                    // imageshortresult, while the return value is the unscaled frame.
                    im2 = (System.Drawing.Bitmap)resizeImage(im, new Size(320, 240));
                    im2 = im2.Clone(new Rectangle(80, 20, 200, 200), im2.PixelFormat);
                    im2.Save(stream, System.Drawing.Imaging.ImageFormat.Jpeg);
                    imageshortresult = stream.ToArray();
                }
                using (var stream = new MemoryStream())
                {
                    im.Save(stream, System.Drawing.Imaging.ImageFormat.Jpeg);
                    return stream.ToArray();
                }
            }
            else
            {
                return null;
            }
        }

        public static System.Drawing.Image resizeImage(System.Drawing.Image imgToResize, System.Drawing.Size size)
        {
            return new System.Drawing.Bitmap(imgToResize, size);
        }


        public void disconnect()
        {
            // With no source attached there is nothing to stop, so a second call does nothing.
            if (videoSourcePlayer.VideoSource != null)
            {
                this.videoSourcePlayer.SignalToStop();
                this.videoSourcePlayer.WaitForStop();
                this.videoSourcePlayer.VideoSource = null;
            }

        }


        ~CalrilixCamCapture()
        {
            // Do not re-create Dispose clean-up code here.
            // Calling Dispose(false) is optimal in terms of
            // readability and maintainability.
            Dispose(false);
           
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // Repeated calls return at once.
            if (disposed)
                return;

            if (disposing)
            {
               
            }

            // Indicate that the instance has been disposed.
            disposed = true;
            
        }
    }
}
