using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Threading;

// Test helper: finger images for the reader stand-ins, and a devices folder per test.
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

    // Puts the finger on the sensor a little later, as a person does after the capture starts.
    public static Thread FingerLater(string file, int finger, int milliseconds = 400)
    {
        var t = new Thread(() => { Thread.Sleep(milliseconds); Finger(file, finger); });
        t.Start();
        return t;
    }

    public void Dispose() { Directory.Delete(Root, true); }
}
