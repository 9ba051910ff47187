// Stand-in for the native HID fingerprint sensor functions that 020's HidScanner calls
// (vc.cppcli.modopts.NativeMethods, from its mixed-mode assembly): a device. Compiled into 020's
// assembly, since they take its internal CTorvinixHidSensor. A sensor is a folder
// $BIOMETRIZE_DEVICES/hidscanner/<name>/ (the first one is used); the image file in it is the
// finger on the sensor. Each native sensor object keeps its own settings, captured image and
// extracted template.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using Com.Torvinix.Hid;
using StandIn;

namespace vc.cppcli.modopts
{
    internal static unsafe class NativeMethods
    {
        private class Sensor
        {
            public readonly Dictionary<string, int> Settings = new Dictionary<string, int>();
            public byte[] Captured;
            public int Width, Height;
            public byte[] Template;
            public volatile bool Stopping;
            public Sensor() { Reset(); }

            public void Reset()
            {
                Settings.Clear();
                Settings["timeout"] = 5000;
                Settings["format"] = 0;
                Settings["templateSize"] = 384;
                Settings["sleep"] = 0;
            }
        }

        private static readonly Dictionary<IntPtr, Sensor> sensors = new Dictionary<IntPtr, Sensor>();

        private static string[] Folders()
        {
            string root = Path.Combine(Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES") ?? "", "hidscanner");
            return Directory.Exists(root) ? Directory.GetDirectories(root).OrderBy(d => d, StringComparer.Ordinal).ToArray() : new string[0];
        }

        private static Bitmap Finger()
        {
            string folder = Folders().FirstOrDefault();
            string file = folder == null ? null : Directory.GetFiles(folder).OrderBy(f => f, StringComparer.Ordinal).FirstOrDefault();
            return file == null ? null : FingerCode.Load(file);
        }

        private static Sensor Of(CTorvinixHidSensor* sensor)
        {
            lock (sensors) return sensor != null && sensors.TryGetValue((IntPtr)sensor, out Sensor s) ? s : null;
        }

        public static void* @new(ulong size) { return (void*)Marshal.AllocHGlobal((IntPtr)(long)size); }

        public static CTorvinixHidSensor* construct(CTorvinixHidSensor* sensor)
        {
            lock (sensors) sensors[(IntPtr)sensor] = new Sensor();
            return sensor;
        }

        public static void destruct(CTorvinixHidSensor* sensor) { lock (sensors) sensors.Remove((IntPtr)sensor); }
        public static void delete(void* memory, ulong size) { Marshal.FreeHGlobal((IntPtr)memory); }

        public static int HidScanner_GetUSBHIDDeviceCount() { return Folders().Length; }
        public static int HidScanner_GetWirelessHIDDeviceCount() { return 0; }

        private static int Size(CTorvinixHidSensor* sensor, bool width)
        {
            if (Folders().Length == 0) return (int)Error.CTRL_ERR_FAIL;
            using (Bitmap finger = Finger()) return finger == null ? 0 : width ? finger.Width : finger.Height;
        }

        public static int HidSensor_GetWidth(CTorvinixHidSensor* sensor) { return Size(sensor, true); }
        public static int HidSensor_GetHeight(CTorvinixHidSensor* sensor) { return Size(sensor, false); }
        public static int HidSensor_GetDeviceType(CTorvinixHidSensor* sensor) { return Folders().Length > 0 ? 1 : (int)Error.CTRL_ERR_FAIL; }

        private static int Set(CTorvinixHidSensor* sensor, string name, int value)
        {
            Sensor s = Of(sensor);
            if (s == null) return (int)Error.CTRL_ERR_INVALID_PARAM;
            s.Settings[name] = value;
            return (int)Error.CTRL_SUCCESS;
        }

        public static int HidSensor_SetCaptureTimeout(CTorvinixHidSensor* sensor, ushort msec) { return Set(sensor, "timeout", msec); }
        public static int HidSensor_SetLfdLevel(CTorvinixHidSensor* sensor, byte level) { return Set(sensor, "lfd", level); }
        public static int HidSensor_SetCaptureSensitivity(CTorvinixHidSensor* sensor, byte level) { return Set(sensor, "sensitivity", level); }
        public static int HidSensor_SetExternalTrigger(CTorvinixHidSensor* sensor, byte on) { return Set(sensor, "trigger", on); }
        public static int HidSensor_SetImageFormat(CTorvinixHidSensor* sensor, byte format) { return format > 1 ? (int)Error.CTRL_ERR_INVALID_PARAM : Set(sensor, "format", format); }
        public static int HidSensor_SetTemplateFormat(CTorvinixHidSensor* sensor, ushort format) { return Set(sensor, "templateFormat", format); }
        public static int HidSensor_SetTemplateSize(CTorvinixHidSensor* sensor, ushort size) { return Set(sensor, "templateSize", size); }
        public static int HidSensor_SetSecurityLevel(CTorvinixHidSensor* sensor, byte level) { return Set(sensor, "security", level); }
        public static int HidSensor_SetAutoRotate(CTorvinixHidSensor* sensor, byte on) { return Set(sensor, "rotate", on); }
        public static int HidSensor_SetSleepMode(CTorvinixHidSensor* sensor, byte mode) { return Set(sensor, "sleep", mode); }

        public static int HidSensor_ResetParameters(CTorvinixHidSensor* sensor)
        {
            Sensor s = Of(sensor);
            if (s == null) return (int)Error.CTRL_ERR_INVALID_PARAM;
            s.Reset();
            return (int)Error.CTRL_SUCCESS;
        }

        public static int HidSensor_ResetDevice(CTorvinixHidSensor* sensor)
        {
            Sensor s = Of(sensor);
            if (s == null) return (int)Error.CTRL_ERR_INVALID_PARAM;
            s.Reset();
            s.Captured = null;
            s.Template = null;
            return (int)Error.CTRL_SUCCESS;
        }

        public static int HidSensor_StopCapture(CTorvinixHidSensor* sensor)
        {
            Sensor s = Of(sensor);
            if (s == null) return (int)Error.CTRL_ERR_INVALID_PARAM;
            s.Stopping = true;
            return (int)Error.CTRL_SUCCESS;
        }

        // Waits for a finger, up to the capture timeout, and keeps its image: raw 8-bit grey
        // levels (format 0) or a BMP (format 1).
        public static int HidSensor_CaptureSingle(CTorvinixHidSensor* sensor, out byte[] image, out int width, out int height)
        {
            image = null;
            width = height = 0;
            Sensor s = Of(sensor);
            if (s == null) return (int)Error.CTRL_ERR_INVALID_PARAM;
            if (Folders().Length == 0) return (int)Error.CTRL_ERR_FAIL;
            s.Stopping = false;
            DateTime end = DateTime.Now.AddMilliseconds(s.Settings["timeout"]);
            Bitmap finger;
            while ((finger = Finger()) == null)
            {
                if (s.Stopping) return (int)Error.CTRL_ERR_CAPTURE_ABORTED;
                if (DateTime.Now >= end) return (int)Error.CTRL_ERR_CAPTURE_TIMEOUT;
                Thread.Sleep(100);
            }
            using (finger)
            {
                width = finger.Width;
                height = finger.Height;
                byte[] gray = FingerCode.Gray(finger);
                s.Captured = gray;
                s.Width = width;
                s.Height = height;
                if (s.Settings["format"] == 0) image = (byte[])gray.Clone();
                else using (var ms = new MemoryStream()) { finger.Save(ms, ImageFormat.Bmp); image = ms.ToArray(); }
            }
            return (int)Error.CTRL_SUCCESS;
        }

        // The template of the image (stubs/Common/FingerCode.cs), padded to the template size set.
        private static int Extract(Sensor s, byte[] gray, int width, int height)
        {
            if (gray == null) return (int)Error.CTRL_ERR_NO_FINGER_FOUND;
            byte[] code = FingerCode.Template(gray, width, height);
            Array.Resize(ref code, Math.Max(code.Length, s.Settings["templateSize"]));
            s.Template = code;
            return (int)Error.CTRL_SUCCESS;
        }

        public static int HidSensor_ExtractFromCapturedImage(CTorvinixHidSensor* sensor)
        {
            Sensor s = Of(sensor);
            return s == null ? (int)Error.CTRL_ERR_INVALID_PARAM : Extract(s, s.Captured, s.Width, s.Height);
        }

        // No image is ever transferred to this sensor from the host.
        public static int HidSensor_ExtractFromTransferImage(CTorvinixHidSensor* sensor)
        {
            return Of(sensor) == null ? (int)Error.CTRL_ERR_INVALID_PARAM : (int)Error.CTRL_ERR_NO_FINGER_FOUND;
        }

        public static int HidSensor_ClearBuffer(CTorvinixHidSensor* sensor, bool image, bool sent)
        {
            Sensor s = Of(sensor);
            if (s == null) return (int)Error.CTRL_ERR_INVALID_PARAM;
            if (image) { s.Captured = null; s.Template = null; }
            return (int)Error.CTRL_SUCCESS;
        }

        // One HID packet: device info (width, height, type), the capture timeout setting, a single
        // capture, the extracted template, a device reset; echo_data repeats the packet header.
        public static int HidSensor_HidCommand(CTorvinixHidSensor* sensor, PacketType pac, Cmd cmd, ushort sub, byte[] cmd_data, byte[] buf_in, out byte[] buf_out, out byte[] echo_data)
        {
            buf_out = null;
            echo_data = new[] { (byte)((int)pac | (int)PacketType.PAC_ECHO), (byte)cmd, (byte)(sub & 0xFF), (byte)(sub >> 8) };
            Sensor s = Of(sensor);
            if (s == null) return (int)Error.CTRL_ERR_INVALID_PARAM;
            if (pac == PacketType.PAC_GET && cmd == Cmd.VAT_DEV_INFO)
            {
                buf_out = BitConverter.GetBytes(HidSensor_GetWidth(sensor)).Concat(BitConverter.GetBytes(HidSensor_GetHeight(sensor)))
                    .Concat(BitConverter.GetBytes(HidSensor_GetDeviceType(sensor))).ToArray();
                return (int)Error.CTRL_SUCCESS;
            }
            if (pac == PacketType.PAC_SET && cmd == Cmd.VAT_CAPTURE_OPT && sub == (ushort)Sub.CVT_TIMEOUT && cmd_data != null && cmd_data.Length >= 2)
                return HidSensor_SetCaptureTimeout(sensor, BitConverter.ToUInt16(cmd_data, 0));
            if (pac == PacketType.PAC_CMD && cmd == Cmd.CMT_CAPTURE && sub == (ushort)Sub.CCT_SINGLE)
                return HidSensor_CaptureSingle(sensor, out buf_out, out _, out _);
            if (pac == PacketType.PAC_CMD && cmd == Cmd.CMT_EXTRACT)
            {
                int result = HidSensor_ExtractFromCapturedImage(sensor);
                buf_out = s.Template;
                return result;
            }
            if (pac == PacketType.PAC_CMD && cmd == Cmd.CMT_DEVICE_CTRL && sub == (ushort)Sub.CDT_RESET_DEVICE)
                return HidSensor_ResetDevice(sensor);
            return (int)Error.CTRL_ERR_UNSUPPORT_CMD;
        }
    }
}
