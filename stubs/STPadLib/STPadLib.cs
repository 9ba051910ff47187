// Stand-in for the obsanor STPadLib signature pad SDK (a device). Compiled into 008's assembly.
// Each pad is a folder $BIOMETRIZE_DEVICES/signpad/<serial>/ holding pad.txt: a line "type N"
// (1 or 2 is a Sigma), then what the pen does once a signature is started: "point x y pressure
// timestamp" lines reach the caller as SignatureDataReceived, and "tap x y" presses the hotspot
// whose rectangle holds the point.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Threading;

namespace obsanor.STPadLibNet
{
    public enum DisplayTarget { DisplayMain = 0, DisplayStore = 1 }
    public enum LedColorFlag { LedFlagGreen = 2 }
    public enum SampleRate { StPadSampleRate125Hz = 0, StPadSampleRate250Hz = 1, StPadSampleRate280Hz = 2, StPadSampleRate500Hz = 3 }
    public enum DisplayImageFlag { StPadDisplayImageSimple = 0 }

    public delegate void DeviceDisconnectedEventHandler(object sender, DeviceDisconnectedEventArgs e);
    public delegate void SensorHotSpotPressedEventHandler(object sender, SensorHotSpotPressedEventArgs e);
    public delegate void SignatureDataReceivedEventHandler(object sender, SignatureDataReceivedEventArgs e);

    public class STPadLib
    {
        private const int ErrorNotOpen = -5;
        private readonly List<Rectangle> hotSpots = new List<Rectangle>();
        private readonly List<Point> points = new List<Point>();
        private string openPad;

        public event DeviceDisconnectedEventHandler DeviceDisconnected;
        public event SensorHotSpotPressedEventHandler SensorHotSpotPressed;
        public event SignatureDataReceivedEventHandler SignatureDataReceived;

        public string ControlAppName { get; set; }
        public bool SignatureState { get; private set; }

        private static string[] Pads()
        {
            string root = Path.Combine(Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES") ?? "", "signpad");
            return Directory.Exists(root) ? Directory.GetDirectories(root).OrderBy(d => d, StringComparer.Ordinal).ToArray() : new string[0];
        }

        private static string[] PadLines(string pad)
        {
            string file = Path.Combine(pad, "pad.txt");
            return File.Exists(file) ? File.ReadAllLines(file) : new string[0];
        }

        public int DeviceGetCount() { return Pads().Length; }

        public void DeviceGetInfo(ref string serial, ref int type, int index)
        {
            string pad = Pads()[index];
            serial = Path.GetFileName(pad);
            string line = PadLines(pad).FirstOrDefault(l => l.StartsWith("type "));
            type = line == null ? 0 : int.Parse(line.Substring(5).Trim());
        }

        public void DeviceOpen(int index, bool eraseDisplay)
        {
            string[] pads = Pads();
            if (index < 0 || index >= pads.Length) throw new STPadException("Device not found", -3);
            openPad = pads[index];
        }

        /// <summary>
        /// The index is ignored: whichever pad is open is closed, whereas the SDK closes the device
        /// at the given index.
        /// </summary>
        public void DeviceClose(int index)
        {
            if (openPad == null) throw new STPadException("Device not open", ErrorNotOpen);
            SignatureState = false;
            openPad = null;
        }

        private void CheckOpen()
        {
            if (openPad == null) throw new STPadException("Device not open", ErrorNotOpen);
        }

        /// <summary>
        /// These display, LED and pen-scrolling calls only check that a pad is open and then do
        /// nothing. On a real pad they change what the device shows or how its pen behaves; for
        /// example, DisplaySetImage draws nothing here.
        /// </summary>
        public void DeviceSetLed(LedColorFlag color) { CheckOpen(); }
        public DisplayTarget DisplaySetTarget(DisplayTarget target) { CheckOpen(); return target; }
        public void DisplayErase() { CheckOpen(); }
        public void DisplaySetImage(int x, int y, Bitmap image) { CheckOpen(); }
        public void DisplaySetImageFromStore(DisplayTarget target) { CheckOpen(); }
        public void SensorSetPenScrollingEnabled(bool enabled) { CheckOpen(); }
        public void SensorClearHotSpots() { hotSpots.Clear(); }
        public void SensorSetSignRect(int left, int top, int width, int height) { CheckOpen(); }

        public int SensorAddHotSpot(int left, int top, int width, int height)
        {
            CheckOpen();
            hotSpots.Add(new Rectangle(left, top, width, height));
            return hotSpots.Count - 1;
        }

        /// <summary>
        /// The stub always reports the 250 Hz mode, whatever pad is open, where the SDK reads the
        /// rate from the connected device.
        /// </summary>
        public SampleRate SensorGetSampleRateMode() { return SampleRate.StPadSampleRate250Hz; }

        /// <summary>
        /// The stub returns the value unchanged, so sensor and display coordinates are the same
        /// here. The SDK converts sensor units to display pixels for the connected pad.
        /// </summary>
        public int SignatureScaleToDisplay(int value) { return value; }

        // Starts the pen: the pad's points and taps arrive on another thread, as the device's do;
        // points count while the signature is being captured, taps until the pad is closed.
        public void SignatureStart()
        {
            CheckOpen();
            points.Clear();
            SignatureState = true;
            string[] lines = PadLines(openPad);
            new Thread(() => Feed(lines)) { IsBackground = true }.Start();
        }

        private void Feed(string[] lines)
        {
            foreach (string line in lines)
            {
                if (openPad == null) return;
                string[] f = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                try
                {
                    if (f.Length == 5 && f[0] == "point" && SignatureState)
                    {
                        points.Add(new Point(int.Parse(f[1]), int.Parse(f[2])));
                        SignatureDataReceived?.Invoke(this, new SignatureDataReceivedEventArgs(int.Parse(f[1]), int.Parse(f[2]), int.Parse(f[3]), int.Parse(f[4])));
                    }
                    else if (f.Length == 3 && f[0] == "tap")
                    {
                        int id = hotSpots.FindIndex(r => r.Contains(int.Parse(f[1]), int.Parse(f[2])));
                        if (id >= 0) SensorHotSpotPressed?.Invoke(this, new SensorHotSpotPressedEventArgs(id));
                    }
                }
                catch (Exception e)
                {
                    // The SDK's callback swallows what the caller's handler throws.
                    Console.Error.WriteLine(e.Message);
                }
            }
        }

        public void SignatureCancel() { SignatureState = false; points.Clear(); }
        public void SignatureRetry() { points.Clear(); SignatureState = true; }

        public int SignatureConfirm()
        {
            SignatureState = false;
            return points.Count;
        }

        public void SignatureGetBounds(out int left, out int top, out int right, out int bottom, int flags)
        {
            left = points.Count == 0 ? 0 : points.Min(p => p.X);
            top = points.Count == 0 ? 0 : points.Min(p => p.Y);
            right = points.Count == 0 ? 0 : points.Max(p => p.X);
            bottom = points.Count == 0 ? 0 : points.Max(p => p.Y);
        }

        // Draws the points received, scaled to the given width, and saves them in the format given.
        public void SignatureSaveAsFileEx(string path, int width, int left, int top, ImageFormat format, int scale, Color color, int flags)
        {
            SignatureGetBounds(out int l, out int t, out int r, out int b, 0);
            float factor = (float)(width - 1) / Math.Max(1, r - l);
            int height = Math.Max(1, (int)((b - t) * factor) + 1);
            using (var bmp = new Bitmap(width, height))
            using (var g = Graphics.FromImage(bmp))
            using (var ink = new Pen(color, 2))
            {
                g.Clear(Color.White);
                PointF[] scaled = points.Select(p => new PointF((p.X - l) * factor, (p.Y - t) * factor)).ToArray();
                if (scaled.Length > 1) g.DrawLines(ink, scaled);
                using (var file = File.Create(path)) bmp.Save(file, format);
            }
        }
    }
}
