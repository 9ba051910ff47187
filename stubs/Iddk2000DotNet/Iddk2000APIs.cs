// Stand-in for the Iddk2000DotNet iris camera SDK (a device). A camera is a folder
// $BIOMETRIZE_DEVICES/iris/<name>/; the eyes it sees are the images right.* and left.* in it. A
// capture finishes once the eyes asked for are there and is aborted by StopCapture otherwise.
// Quality (contrast and usable area), the template (an iris code of the ring around the pupil, see
// IrisCode) and the distance of a comparison (the share of differing bits, scaled so that 0.32 of
// them, the usual decision point for iris codes, is 0.5) are computed from the images.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;

namespace Iddk2000DotNet
{
    public enum IddkResult : uint
    {
        IDDKE_ERROR_SUCCESS = 0, IDDKE_ERROR_BASIC_UNDEFINED = 1, IDDKE_ERROR_DEVICE_NOT_FOUND = 2,
        IDDKE_ERROR_DEVICE_NOT_OPEN = 3, IDDKE_ERROR_INIT_ALREADY_DONE = 4, IDDKE_ERROR_NO_RESULT = 5,
        IDDKE_ERROR_INVALID_PARAMETER = 6, IDDKE_ERROR_KEY_NOT_AUTHORIZED = 7, IDDKE_ERROR_QUALITY_WARNING = 8,
        IDDKW_WARNING_SESSION_DONE = 9,
    }
    public enum IddkCaptureStatus { IDDK_CP_STATUS_TOUCH_SENSOR_IS_ON, IDDK_CP_STATUS_CALIBRATING, IDDK_CP_STATUS_CAPTURING, IDDK_CP_STATUS_FINISHED, IDDK_CP_STATUS_ABORTED }
    public enum IddkCommStd { IDDK_USB_COMM }
    public enum IddkProductId { IDDK_PID_CMOS_12M }
    public enum IddkCaptureMode { IDDK_CM_NORMAL }
    public enum IddkCaptureOperationMode { COM_DEDUPLICATION }
    public enum IddkQualityMode { AUTO_MODE }
    public enum IddkEyeSubtype { EYE_UNKNOWN = 0, EYE_LEFT = 1, EYE_RIGHT = 2, EYE_BOTH = 3 }
    public enum IddkIsoRevision { IDDK_ISO_2011_REVISION }
    public enum IddkImageFormat { IDDK_FORMAT_BMP }
    public enum IddkEncryptionMode { IDDK_ENCRYPTION_DISABLE }
    public enum IddkLedId { IDDK_LED_ID_NORMAL }
    public enum IddkSleepCode { SLEEP_CODE_DEEP }
    public enum IddkSystemRole { IDDK_IS_ENROLLING }
    public enum IddkRecoveryCode { RECOVERY_FORMAT_USER }
    public enum IddkImageKind { IDDK_IK_RAW_IMAGE }

    public delegate void IDDKCAPTUREPROC(object param, List<IddkImage> images, IddkCaptureStatus captureStatus, IddkResult captureError);

    public class IddkConfig { }
    public class IddkDeviceInfo { public string SerialNumber { get; set; } }
    public class IddkDeviceConfig
    {
        public IddkEncryptionMode EncryptionMode { get; set; }
        public bool EnableDeduplication { get; set; }
        public bool EnableStream { get; set; }
        public IddkImageFormat StreamFormat { get; set; }
    }
    public class IddkDataBuffer { public byte[] Data { get; set; } }
    public class IddkImage
    {
        public byte[] ImageData { get; set; }
        public int ImageWidth { get; set; }
        public int ImageHeight { get; set; }
    }
    public class IddkIrisQuality
    {
        public int TotalScore { get; set; }
        public int UsableArea { get; set; }
    }

    public class Iddk2000APIs
    {
        private string folder;
        private bool cameraReady;
        private volatile bool stopping;
        private Thread capturing;
        private IddkImage[] eyes; // right, left; null where not captured

        private static string Root { get { return Path.Combine(Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES") ?? "", "iris"); } }

        public static uint GetSdkVersion() { return 0x02000000; }

        public static IddkResult GetSdkDescription(out string description)
        {
            description = "Iris camera stand-in";
            return IddkResult.IDDKE_ERROR_SUCCESS;
        }

        public static IddkResult ScanDevices(List<string> devices)
        {
            if (Directory.Exists(Root)) devices.AddRange(Directory.GetDirectories(Root).Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal));
            return devices.Count > 0 ? IddkResult.IDDKE_ERROR_SUCCESS : IddkResult.IDDKE_ERROR_DEVICE_NOT_FOUND;
        }

        public IddkResult OpenDevice(string name)
        {
            if (folder != null) return IddkResult.IDDKE_ERROR_INIT_ALREADY_DONE;
            if (!Directory.Exists(Path.Combine(Root, name))) return IddkResult.IDDKE_ERROR_DEVICE_NOT_FOUND;
            folder = Path.Combine(Root, name);
            return IddkResult.IDDKE_ERROR_SUCCESS;
        }

        public IddkResult CloseDevice()
        {
            if (folder == null) return IddkResult.IDDKE_ERROR_DEVICE_NOT_OPEN;
            StopCapture();
            folder = null;
            cameraReady = false;
            return IddkResult.IDDKE_ERROR_SUCCESS;
        }

        public IddkResult Recovery(IddkRecoveryCode code) { return IddkResult.IDDKE_ERROR_SUCCESS; }

        public IddkResult InitCamera(object imageWidth, object imageHeight)
        {
            if (folder == null) return IddkResult.IDDKE_ERROR_DEVICE_NOT_OPEN;
            cameraReady = true;
            return IddkResult.IDDKE_ERROR_SUCCESS;
        }

        public IddkResult DeinitCamera()
        {
            if (!cameraReady) return IddkResult.IDDKE_ERROR_DEVICE_NOT_OPEN;
            cameraReady = false;
            return IddkResult.IDDKE_ERROR_SUCCESS;
        }

        public IddkResult StartCapture(IddkCaptureMode mode, int count, IddkQualityMode quality, IddkCaptureOperationMode operation,
            IddkEyeSubtype eye, bool autoLeds, IDDKCAPTUREPROC callback, object param)
        {
            if (!cameraReady) return IddkResult.IDDKE_ERROR_DEVICE_NOT_OPEN;
            eyes = null;
            stopping = false;
            string dir = folder;
            capturing = new Thread(() => Capture(dir, eye, callback, param)) { IsBackground = true };
            capturing.Start();
            return IddkResult.IDDKE_ERROR_SUCCESS;
        }

        // Looks at the camera's folder ten times a second until the eyes asked for are there.
        private void Capture(string dir, IddkEyeSubtype eye, IDDKCAPTUREPROC callback, object param)
        {
            bool right = eye != IddkEyeSubtype.EYE_LEFT, left = eye != IddkEyeSubtype.EYE_RIGHT;
            while (!stopping)
            {
                IddkImage r = right ? Load(dir, "right") : null, l = left ? Load(dir, "left") : null;
                if ((!right || r != null) && (!left || l != null))
                {
                    eyes = new[] { r, l };
                    callback(param, eyes.ToList(), IddkCaptureStatus.IDDK_CP_STATUS_FINISHED, IddkResult.IDDKE_ERROR_SUCCESS);
                    return;
                }
                Thread.Sleep(100);
            }
            callback(param, new List<IddkImage>(), IddkCaptureStatus.IDDK_CP_STATUS_ABORTED, IddkResult.IDDKE_ERROR_SUCCESS);
        }

        private static IddkImage Load(string dir, string name)
        {
            string file = Directory.Exists(dir) ? Directory.GetFiles(dir, name + ".*").FirstOrDefault() : null;
            if (file == null) return null;
            using (var bmp = new Bitmap(new MemoryStream(File.ReadAllBytes(file))))
            {
                var gray = new byte[bmp.Width * bmp.Height];
                for (int y = 0; y < bmp.Height; y++)
                    for (int x = 0; x < bmp.Width; x++)
                    {
                        Color c = bmp.GetPixel(x, y);
                        gray[y * bmp.Width + x] = (byte)((c.R * 299 + c.G * 587 + c.B * 114) / 1000);
                    }
                return new IddkImage { ImageData = gray, ImageWidth = bmp.Width, ImageHeight = bmp.Height };
            }
        }

        public IddkResult StopCapture()
        {
            stopping = true;
            return IddkResult.IDDKE_ERROR_SUCCESS;
        }

        public IddkResult ClearCapture(IddkEyeSubtype eye)
        {
            eyes = null;
            return IddkResult.IDDKE_ERROR_SUCCESS;
        }

        public IddkResult GetResultImage(IddkImageKind kind, IddkImageFormat format, int compression, List<IddkImage> images)
        {
            if (eyes == null) return IddkResult.IDDKE_ERROR_NO_RESULT;
            images.AddRange(eyes);
            return IddkResult.IDDKE_ERROR_SUCCESS;
        }

        // Contrast (the grey levels' spread) and the share of pixels neither too dark nor too
        // bright, each 0 to 100, for every eye captured.
        public IddkResult GetResultQuality(List<IddkIrisQuality> qualities)
        {
            if (eyes == null) return IddkResult.IDDKE_ERROR_NO_RESULT;
            foreach (IddkImage eye in eyes.Where(e => e != null))
            {
                double mean = eye.ImageData.Average(b => (double)b);
                double spread = Math.Sqrt(eye.ImageData.Average(b => (b - mean) * (b - mean)));
                qualities.Add(new IddkIrisQuality
                {
                    TotalScore = (int)Math.Min(100, spread * 100 / 64),
                    UsableArea = eye.ImageData.Count(b => b >= 20 && b <= 235) * 100 / eye.ImageData.Length,
                });
            }
            return IddkResult.IDDKE_ERROR_SUCCESS;
        }

        public IddkResult GetResultTemplate(IddkDataBuffer template)
        {
            if (eyes == null) return IddkResult.IDDKE_ERROR_NO_RESULT;
            template.Data = Code();
            return IddkResult.IDDKE_ERROR_SUCCESS;
        }

        public IddkResult Compare11WithTemplate(IddkDataBuffer template, out float distance)
        {
            distance = 1;
            if (eyes == null) return IddkResult.IDDKE_ERROR_NO_RESULT;
            byte[] code = Code();
            if (template == null || template.Data == null || template.Data.Length != code.Length) return IddkResult.IDDKE_ERROR_INVALID_PARAMETER;
            int differing = 0;
            for (int i = 0; i < code.Length; i++)
                for (int bit = 0; bit < 8; bit++)
                    if (((code[i] ^ template.Data[i]) >> bit & 1) == 1) differing++;
            distance = differing / (code.Length * 8f) * 0.5f / 0.32f;
            return IddkResult.IDDKE_ERROR_SUCCESS;
        }

        private byte[] Code()
        {
            var code = new List<byte>();
            foreach (IddkImage eye in eyes.Where(e => e != null)) code.AddRange(IrisCode(eye));
            return code.ToArray();
        }

        // The iris texture: the ring from 1.2 to 2 pupil radii round the pupil (the eye's darkest
        // part), cut into 8 rings of 32 cells; a bit is set where a cell is brighter than the next
        // one round its ring. 32 bytes an eye.
        private static byte[] IrisCode(IddkImage eye)
        {
            byte[] data = eye.ImageData;
            int width = eye.ImageWidth, min = data.Min(), max = data.Max(), dark = 0;
            double sx = 0, sy = 0;
            for (int i = 0; i < data.Length; i++)
                if (data[i] <= min + (max - min) / 10) { sx += i % width; sy += i / width; dark++; }
            double cx = sx / dark, cy = sy / dark, pupil = Math.Max(1, Math.Sqrt(dark / Math.PI));
            var sum = new double[8, 32];
            var count = new int[8, 32];
            for (int i = 0; i < data.Length; i++)
            {
                double dx = i % width - cx, dy = i / width - cy, r = Math.Sqrt(dx * dx + dy * dy) / pupil;
                if (r < 1.2 || r >= 2) continue;
                int ring = (int)((r - 1.2) / 0.8 * 8), cell = (int)((Math.Atan2(dy, dx) + Math.PI) / (2 * Math.PI) * 32) % 32;
                sum[ring, cell] += data[i];
                count[ring, cell]++;
            }
            var bits = new byte[32];
            for (int ring = 0; ring < 8; ring++)
                for (int cell = 0; cell < 32; cell++)
                {
                    int next = (cell + 1) % 32;
                    double here = count[ring, cell] > 0 ? sum[ring, cell] / count[ring, cell] : 0, there = count[ring, next] > 0 ? sum[ring, next] / count[ring, next] : 0;
                    if (here > there) bits[ring * 4 + cell / 8] |= (byte)(1 << (cell % 8));
                }
            return bits;
        }
    }
}
