// Stand-in for the Torvinix fingerprint scanner SDK (a device). A scanner is a folder
// $BIOMETRIZE_DEVICES/torvinix/<serial>/; a finger on the sensor is the image file in it (no file:
// no finger). While capturing, the scanner looks at the sensor ten times a second and tells the
// caller whether a finger is on it; the last image with a finger stays in the capture buffer.
// Templates, quality and matches are computed from the images (stubs/Common/FingerCode.cs).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Threading;
using StandIn;

namespace Torvinix
{
    public enum UFS_STATUS
    {
        OK = 0, ERR_GENERAL = -1, ERR_CAPTURE = -2, ERR_SCANAPI_ALREADY_INITIALIZED = -3, ERR_NOT_INITIALIZED = -4,
        ERR_NO_IMAGE = -5, ERR_CAPTURE_RUNNING = -6, ERR_UNSUPPORTED = -7, ERR_INVALID_PARAM = -8,
    }

    public enum UFM_STATUS { OK = 0, ERR_INVALID_PARAM = -1, ERR_INVALID_TEMPLATE = -2 }

    public class UFScannerManagerScannerEventArgs : EventArgs
    {
        public UFScannerManagerScannerEventArgs(bool sensorOn) { SensorOn = sensorOn; }
        public bool SensorOn { get; }
    }

    public class UFScannerCaptureEventArgs : EventArgs
    {
        public UFScannerCaptureEventArgs(bool fingerOn) { FingerOn = fingerOn; }
        public bool FingerOn { get; }
    }

    public delegate void UFS_SCANNER_PROC(object sender, UFScannerManagerScannerEventArgs e);
    public delegate int UFS_CAPTURE_PROC(object sender, UFScannerCaptureEventArgs e);

    public class UFScannerCollection : List<UFScanner> { }

    public class UFScannerManager
    {
        private readonly ISynchronizeInvoke synchronizer;
        private bool initialized;

        public UFScannerManager(ISynchronizeInvoke synchronizer) { this.synchronizer = synchronizer; }

        public event UFS_SCANNER_PROC ScannerEvent;

        public UFScannerCollection Scanners { get; } = new UFScannerCollection();

        public UFS_STATUS Init()
        {
            if (initialized) return UFS_STATUS.ERR_SCANAPI_ALREADY_INITIALIZED;
            initialized = true;
            return Update();
        }

        public UFS_STATUS Update()
        {
            if (!initialized) return UFS_STATUS.ERR_NOT_INITIALIZED;
            string root = Path.Combine(Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES") ?? "", "torvinix");
            var folders = Directory.Exists(root) ? Directory.GetDirectories(root).OrderBy(d => d, StringComparer.Ordinal).ToList() : new List<string>();
            Scanners.RemoveAll(s => !folders.Contains(s.Folder));
            foreach (string folder in folders.Where(f => Scanners.All(s => s.Folder != f)))
            {
                Scanners.Add(new UFScanner(folder));
                ScannerEvent?.Invoke(this, new UFScannerManagerScannerEventArgs(true));
            }
            return UFS_STATUS.OK;
        }

        public UFS_STATUS Uninit()
        {
            if (!initialized) return UFS_STATUS.ERR_NOT_INITIALIZED;
            foreach (UFScanner scanner in Scanners) scanner.AbortCapturing();
            Scanners.Clear();
            initialized = false;
            return UFS_STATUS.OK;
        }
    }

    public class UFScanner
    {
        private readonly object sync = new object();
        private Bitmap buffer;
        private volatile bool aborting;
        private Thread thread;

        internal UFScanner(string folder) { Folder = folder; }

        internal string Folder { get; }
        public int DetectFake { get; set; }
        public int Timeout { get; set; }
        public int TemplateSize { get; set; }
        public bool DetectCore { get; set; }
        public int nTemplateType { get; set; }
        public bool IsCapturing { get { return thread != null && thread.IsAlive; } }

        public event UFS_CAPTURE_PROC CaptureEvent;

        public static UFS_STATUS GetErrorString(UFS_STATUS status, out string message)
        {
            switch (status)
            {
                case UFS_STATUS.OK: message = "Correcto"; break;
                case UFS_STATUS.ERR_CAPTURE: message = "Error de captura"; break;
                case UFS_STATUS.ERR_SCANAPI_ALREADY_INITIALIZED: message = "El lector ya esta inicializado"; break;
                case UFS_STATUS.ERR_NOT_INITIALIZED: message = "El lector no esta inicializado"; break;
                case UFS_STATUS.ERR_NO_IMAGE: message = "No hay imagen de huella capturada"; break;
                case UFS_STATUS.ERR_CAPTURE_RUNNING: message = "Hay una captura en curso"; break;
                case UFS_STATUS.ERR_UNSUPPORTED: message = "Operacion no soportada"; break;
                case UFS_STATUS.ERR_INVALID_PARAM: message = "Parametro no valido"; break;
                default: message = "Error general"; break;
            }
            return UFS_STATUS.OK;
        }

        private Bitmap Sensor()
        {
            string file = Directory.Exists(Folder) ? Directory.GetFiles(Folder).OrderBy(f => f, StringComparer.Ordinal).FirstOrDefault() : null;
            return file == null ? null : FingerCode.Load(file);
        }

        public UFS_STATUS ClearCaptureImageBuffer()
        {
            lock (sync) buffer = null;
            return UFS_STATUS.OK;
        }

        // Takes what the sensor sees at once, then goes on looking until the caller's handler
        // returns 0, the capture is aborted or its timeout passes.
        public UFS_STATUS StartCapturing()
        {
            AbortCapturing();
            aborting = false;
            Bitmap first = Sensor();
            if (first != null) lock (sync) buffer = first;
            thread = new Thread(Capture) { IsBackground = true };
            thread.Start();
            return UFS_STATUS.OK;
        }

        private void Capture()
        {
            DateTime end = Timeout > 0 ? DateTime.Now.AddMilliseconds(Timeout) : DateTime.MaxValue;
            while (!aborting && DateTime.Now < end)
            {
                Bitmap image = Sensor();
                if (image != null) lock (sync) buffer = image;
                UFS_CAPTURE_PROC handler = CaptureEvent;
                if (handler != null && handler(this, new UFScannerCaptureEventArgs(image != null)) == 0) return;
                Thread.Sleep(100);
            }
        }

        public UFS_STATUS AbortCapturing()
        {
            aborting = true;
            if (thread != null && thread != Thread.CurrentThread) thread.Join();
            return UFS_STATUS.OK;
        }

        private byte[] BufferGray(out int width, out int height)
        {
            lock (sync)
            {
                width = buffer?.Width ?? 0;
                height = buffer?.Height ?? 0;
                return buffer == null ? null : FingerCode.Gray(buffer);
            }
        }

        public UFS_STATUS ExtractEx(int maxTemplateSize, byte[] template, out int templateSize, out int quality)
        {
            templateSize = 0;
            quality = 0;
            if (template == null) return UFS_STATUS.ERR_INVALID_PARAM;
            byte[] gray = BufferGray(out int width, out int height);
            if (gray == null) return UFS_STATUS.ERR_NO_IMAGE;
            byte[] code = FingerCode.Template(gray, width, height);
            if (code.Length > maxTemplateSize || code.Length > template.Length) return UFS_STATUS.ERR_INVALID_PARAM;
            code.CopyTo(template, 0);
            templateSize = code.Length;
            quality = FingerCode.Quality(gray);
            return UFS_STATUS.OK;
        }

        public UFS_STATUS SaveCaptureImageBufferToBMP(string fileName)
        {
            lock (sync)
            {
                if (buffer == null) return UFS_STATUS.ERR_NO_IMAGE;
                using (var file = File.Create(fileName)) buffer.Save(file, ImageFormat.Bmp);
            }
            return UFS_STATUS.OK;
        }

        // This stand-in has no WSQ encoder.
        public UFS_STATUS SaveCaptureImageBufferToWSQ(string fileName, float ratio)
        {
            return UFS_STATUS.ERR_UNSUPPORTED;
        }

        // Picks the templates that agree best with the others (the smallest summed distance).
        public UFS_STATUS SelectTemplateEx(int maxTemplateSize, byte[][] input, int[] inputSizes, int inputNum, byte[][] output, int[] outputSizes, int outputNum)
        {
            if (inputNum < outputNum || input.Take(inputNum).Any(t => !FingerCode.IsTemplate(t))) return UFS_STATUS.ERR_INVALID_PARAM;
            var best = Enumerable.Range(0, inputNum)
                .OrderBy(i => Enumerable.Range(0, inputNum).Sum(j => FingerCode.Distance(input[i], 0, input[j], 0))).Take(outputNum).ToList();
            for (int k = 0; k < best.Count; k++)
            {
                Array.Copy(input[best[k]], output[k], inputSizes[best[k]]);
                outputSizes[k] = inputSizes[best[k]];
            }
            return UFS_STATUS.OK;
        }
    }

    public class UFMatcher
    {
        public int SecurityLevel { get; set; } = 4;
        public int nTemplateType { get; set; }

        public static UFM_STATUS GetErrorString(UFM_STATUS status, out string message)
        {
            message = status == UFM_STATUS.OK ? "Correcto" : status == UFM_STATUS.ERR_INVALID_TEMPLATE ? "Template no valido" : "Parametro no valido";
            return UFM_STATUS.OK;
        }

        // Higher security levels accept fewer differing bits (level 1: 40 %, level 7: 10 %).
        public UFM_STATUS Verify(byte[] template1, int size1, byte[] template2, int size2, out bool verifySucceed)
        {
            verifySucceed = false;
            if (template1 == null || template2 == null || size1 < FingerCode.Size || size2 < FingerCode.Size) return UFM_STATUS.ERR_INVALID_PARAM;
            if (!FingerCode.IsTemplate(template1) || !FingerCode.IsTemplate(template2)) return UFM_STATUS.ERR_INVALID_TEMPLATE;
            verifySucceed = FingerCode.Distance(template1, 0, template2, 0) < 0.45 - 0.05 * Math.Max(1, Math.Min(7, SecurityLevel));
            return UFM_STATUS.OK;
        }
    }
}
