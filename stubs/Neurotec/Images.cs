// Stand-in for Neurotec.Images: images kept as bitmaps. An 8-bit grey image is an NGrayscaleImage,
// whose native handle (for the NBiometricTools stand-in) holds width, height, stride, resolution
// and the pixels.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Neurotec.Images
{
    public sealed class NImageFormat
    {
        private NImageFormat(ImageFormat format) { Format = format; }
        internal ImageFormat Format { get; }
        public static NImageFormat Jpeg { get; } = new NImageFormat(ImageFormat.Jpeg);
    }

    public class NImage : NObject
    {
        internal NImage(Bitmap bitmap) { Bitmap = bitmap; HorzResolution = VertResolution = bitmap.HorizontalResolution; }
        internal Bitmap Bitmap { get; }
        public float HorzResolution { get; set; }
        public float VertResolution { get; set; }
        public int Width { get { return Bitmap.Width; } }
        public int Height { get { return Bitmap.Height; } }

        private static bool IsGray(Bitmap bitmap)
        {
            return bitmap.PixelFormat == PixelFormat.Format8bppIndexed && bitmap.Palette.Entries.All(c => c.R == c.G && c.G == c.B);
        }

        public static NImage FromBitmap(Bitmap bitmap)
        {
            var copy = new Bitmap(bitmap);
            return IsGray(bitmap) ? new NGrayscaleImage(bitmap) : new NImage(copy);
        }

        public static NImage FromStream(Stream stream)
        {
            using (var bitmap = new Bitmap(stream)) return FromBitmap(bitmap);
        }

        public static NImage FromFile(string fileName)
        {
            return FromStream(new MemoryStream(File.ReadAllBytes(fileName)));
        }

        public Bitmap ToBitmap() { return new Bitmap(Bitmap); }

        public void Save(Stream stream, NImageFormat format) { Bitmap.Save(stream, format.Format); }
    }

    public sealed class NGrayscaleImage : NImage
    {
        internal NGrayscaleImage(Bitmap gray) : base(new Bitmap(gray))
        {
            var data = gray.LockBits(new Rectangle(0, 0, gray.Width, gray.Height), ImageLockMode.ReadOnly, PixelFormat.Format8bppIndexed);
            Pixels = new byte[gray.Width * gray.Height];
            for (int y = 0; y < gray.Height; y++)
            {
                byte[] row = new byte[gray.Width];
                Marshal.Copy(data.Scan0 + y * data.Stride, row, 0, gray.Width);
                for (int x = 0; x < gray.Width; x++) Pixels[y * gray.Width + x] = gray.Palette.Entries[row[x]].R;
            }
            gray.UnlockBits(data);
        }

        internal byte[] Pixels { get; }

        protected override HNObject CreateHandle()
        {
            IntPtr block = Marshal.AllocHGlobal(16 + Pixels.Length);
            Marshal.WriteInt32(block, 0, Width);
            Marshal.WriteInt32(block, 4, Height);
            Marshal.WriteInt32(block, 8, Width);
            Marshal.WriteInt32(block, 12, (int)HorzResolution);
            Marshal.Copy(Pixels, 0, block + 16, Pixels.Length);
            return new HNObject(block, true);
        }
    }
}
