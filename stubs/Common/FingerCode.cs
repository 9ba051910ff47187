// Shared by the fingerprint reader stand-ins: what they compute from a finger image. The image is
// read as grey levels; its quality is its contrast, and its template an 8-byte tag followed by one
// bit per cell of a 32 x 32 grid, set where the cell is darker than the image (ridges are dark).
// Two templates match when few of their bits differ.
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;

namespace StandIn
{
    internal static class FingerCode
    {
        public const int Size = 8 + 128;
        private static readonly byte[] Tag = Encoding.ASCII.GetBytes("FPCODE01");

        public static byte[] Gray(Bitmap bmp)
        {
            var gray = new byte[bmp.Width * bmp.Height];
            for (int y = 0; y < bmp.Height; y++)
                for (int x = 0; x < bmp.Width; x++)
                {
                    Color c = bmp.GetPixel(x, y);
                    gray[y * bmp.Width + x] = (byte)((c.R * 299 + c.G * 587 + c.B * 114) / 1000);
                }
            return gray;
        }

        public static Bitmap Load(string file)
        {
            return new Bitmap(new MemoryStream(File.ReadAllBytes(file)));
        }

        // 0 to 100: the spread of the grey levels.
        public static int Quality(byte[] gray)
        {
            double mean = gray.Average(b => (double)b);
            return (int)Math.Min(100, Math.Sqrt(gray.Average(b => (b - mean) * (b - mean))) * 100 / 64);
        }

        public static byte[] Template(byte[] gray, int width, int height)
        {
            double mean = gray.Average(b => (double)b);
            byte[] code = new byte[Size];
            Tag.CopyTo(code, 0);
            int w = Math.Max(1, width / 32), h = Math.Max(1, height / 32);
            for (int cell = 0; cell < 1024; cell++)
            {
                int cx = cell % 32, cy = cell / 32;
                double sum = 0; int n = 0;
                for (int y = cy * h; y < Math.Min(height, (cy + 1) * h); y++)
                    for (int x = cx * w; x < Math.Min(width, (cx + 1) * w); x++) { sum += gray[y * width + x]; n++; }
                if (n > 0 && sum / n < mean) code[8 + cell / 8] |= (byte)(1 << (cell % 8));
            }
            return code;
        }

        public static bool IsTemplate(byte[] data, int offset = 0)
        {
            return data != null && data.Length >= offset + Size && Tag.SequenceEqual(data.Skip(offset).Take(Tag.Length));
        }

        // Share of differing bits, 0 (same image) to 1.
        public static double Distance(byte[] a, int offsetA, byte[] b, int offsetB)
        {
            int differing = 0;
            for (int i = 8; i < Size; i++)
                for (int bit = 0; bit < 8; bit++)
                    if (((a[offsetA + i] ^ b[offsetB + i]) >> bit & 1) == 1) differing++;
            return differing / 1024.0;
        }
    }
}
