// Stand-in for AForge.Controls.VideoSourcePlayer: a control that shows the last frame of its video
// source and hands out a copy of it.
using System.Drawing;
using System.Windows.Forms;
using AForge.Video;

namespace AForge.Controls
{
    public class VideoSourcePlayer : Control
    {
        private readonly object sync = new object();
        private IVideoSource videoSource;
        private Bitmap currentFrame;

        public IVideoSource VideoSource
        {
            get { return videoSource; }
            set
            {
                if (videoSource != null) videoSource.NewFrame -= OnNewFrame;
                videoSource = value;
                lock (sync) currentFrame = null;
                if (videoSource != null) videoSource.NewFrame += OnNewFrame;
            }
        }

        public void Start() { videoSource?.Start(); }
        public void Stop() { videoSource?.Stop(); }
        public void SignalToStop() { videoSource?.SignalToStop(); }
        public void WaitForStop() { videoSource?.WaitForStop(); }

        public Bitmap GetCurrentVideoFrame()
        {
            lock (sync) return currentFrame == null ? null : new Bitmap(currentFrame);
        }

        private void OnNewFrame(object sender, NewFrameEventArgs e)
        {
            lock (sync) currentFrame = new Bitmap(e.Frame);
            if (IsHandleCreated) BeginInvoke((MethodInvoker)Invalidate);
        }

        /// <summary>
        /// Paints only the last frame, stretched over the client area; AForge's player also draws a
        /// border and a "Not connected" text.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            lock (sync)
                if (currentFrame != null) e.Graphics.DrawImage(currentFrame, ClientRectangle);
        }
    }
}
