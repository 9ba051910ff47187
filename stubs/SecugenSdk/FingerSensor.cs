// Stand-in for the Secugen fingerprint reader SDK (a device). A reader is a folder
// $BIOMETRIZE_DEVICES/secugen/<serial>/; a finger on it is the image file in it. The device reports
// its serial in a 16-byte field padded with NULs. Templates and matches are computed from the
// images (stubs/Common/FingerCode.cs); a merged template holds several fingers' templates.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using StandIn;

namespace Secugen.Sdk
{
    public class FingerSensor
    {
        private static readonly byte[] MergedTag = Encoding.ASCII.GetBytes("FPMERGED");
        private readonly string folder;

        private static string Root { get { return Path.Combine(Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES") ?? "", "secugen"); } }

        public static string[] Devices()
        {
            return Directory.Exists(Root) ? Directory.GetDirectories(Root).Select(Path.GetFileName).OrderBy(n => n, StringComparer.Ordinal).ToArray() : new string[0];
        }

        public FingerSensor(string serial) { folder = Path.Combine(Root, serial); }

        public bool IsOpen { get; private set; }

        public byte[] SerialNumber
        {
            get
            {
                byte[] field = new byte[16];
                byte[] serial = Encoding.ASCII.GetBytes(Path.GetFileName(folder));
                Array.Copy(serial, field, Math.Min(serial.Length, field.Length));
                return field;
            }
        }

        public bool Open() { IsOpen = Directory.Exists(folder); return IsOpen; }
        public void Close() { IsOpen = false; }

        // Waits for a finger on the sensor; null when none comes within the time given.
        public Bitmap Capture(int timeoutMilliseconds)
        {
            if (!IsOpen) throw new InvalidOperationException("The reader is not open.");
            DateTime end = DateTime.Now.AddMilliseconds(timeoutMilliseconds);
            do
            {
                string file = Directory.Exists(folder) ? Directory.GetFiles(folder).OrderBy(f => f, StringComparer.Ordinal).FirstOrDefault() : null;
                if (file != null) return FingerCode.Load(file);
                Thread.Sleep(100);
            } while (DateTime.Now < end);
            return null;
        }

        public byte[] CreateTemplate(Bitmap image)
        {
            return FingerCode.Template(FingerCode.Gray(image), image.Width, image.Height);
        }

        public static int Quality(Bitmap image) { return FingerCode.Quality(FingerCode.Gray(image)); }

        // One template holding the fingers of both: a tag, the count, then each finger's template.
        public static byte[] Merge(byte[] first, byte[] second)
        {
            var fingers = Fingers(first).Concat(Fingers(second)).ToList();
            if (fingers.Count == 0) return null;
            var merged = new List<byte>(MergedTag) { (byte)fingers.Count };
            foreach (byte[] finger in fingers) merged.AddRange(finger);
            return merged.ToArray();
        }

        public static List<byte[]> Fingers(byte[] template)
        {
            var fingers = new List<byte[]>();
            if (FingerCode.IsTemplate(template)) fingers.Add(template.Take(FingerCode.Size).ToArray());
            else if (template != null && template.Length > MergedTag.Length && MergedTag.SequenceEqual(template.Take(MergedTag.Length)))
                for (int i = 0; i < template[MergedTag.Length]; i++)
                    fingers.Add(template.Skip(MergedTag.Length + 1 + i * FingerCode.Size).Take(FingerCode.Size).ToArray());
            return fingers;
        }

        // True when the probe's finger is one of the template's.
        public static bool Match(byte[] template, byte[] probe)
        {
            return FingerCode.IsTemplate(probe) && Fingers(template).Any(f => FingerCode.Distance(f, 0, probe, 0) < 0.25);
        }
    }
}
