using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Threading;

// Test helper: finger and eye images for the reader stand-ins, and a devices folder per test.
public class DevicesFolder : IDisposable
{
    public readonly string Root = Path.Combine(Path.GetTempPath(), "dev" + Guid.NewGuid().ToString("N"));

    public DevicesFolder()
    {
        Directory.CreateDirectory(Root);
        Environment.SetEnvironmentVariable("BIOMETRIZE_DEVICES", Root);
    }

    public string Reader(string kind, string name)
    {
        string dir = Path.Combine(Root, kind, name);
        Directory.CreateDirectory(dir);
        return dir;
    }

    // Ridges as stripes at an angle and spacing that the finger number sets.
    public static void Finger(string file, int finger, int width = 256, int height = 320)
    {
        double angle = finger * 0.7, period = 5 + finger % 4;
        using (var bmp = new Bitmap(width, height))
        {
            for (int y = 0; y < height; y++)
                for (int x = 0; x < width; x++)
                {
                    int v = (int)(128 + 110 * Math.Sin((x * Math.Cos(angle) + y * Math.Sin(angle) + x * y / 400.0) / period));
                    bmp.SetPixel(x, y, Color.FromArgb(v, v, v));
                }
            bmp.Save(file, ImageFormat.Bmp);
        }
    }

    // An eye: white round an iris whose texture (grey patches) the person number sets, and a dark pupil.
    public static void Eye(string file, int person, int width = 320, int height = 240)
    {
        var random = new Random(person);
        var texture = new int[8, 48];
        for (int r = 0; r < 8; r++)
            for (int a = 0; a < 48; a++) texture[r, a] = random.Next(60, 170);
        int pupil = height / 10, iris = height / 3;
        using (var bmp = new Bitmap(width, height))
        {
            for (int y = 0; y < height; y++)
                for (int x = 0; x < width; x++)
                {
                    double d = Math.Sqrt((x - width / 2) * (x - width / 2) + (y - height / 2) * (y - height / 2));
                    int sector = (int)((Math.Atan2(y - height / 2, x - width / 2) + Math.PI) / (2 * Math.PI) * 48) % 48;
                    int v = d < pupil ? 20 : d < iris ? texture[(int)((d - pupil) * 8 / (iris - pupil)), sector] : 225;
                    bmp.SetPixel(x, y, Color.FromArgb(v, v, v));
                }
            bmp.Save(file, ImageFormat.Png);
        }
    }

    // Puts the finger on the sensor a little later, as a person does after the capture starts.
    public static Thread FingerLater(string file, int finger, int milliseconds = 400)
    {
        var t = new Thread(() => { Thread.Sleep(milliseconds); Finger(file, finger); });
        t.Start();
        return t;
    }

    public void Dispose() { Directory.Delete(Root, true); }
}
