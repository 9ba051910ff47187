using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Calrilix.FaceReader;
using Xunit;

public class CamCaptureTests : IDisposable
{
    private readonly string devices = Path.Combine(Path.GetTempPath(), "cams" + Guid.NewGuid().ToString("N"));

    public CamCaptureTests() { Directory.CreateDirectory(devices); Environment.SetEnvironmentVariable("BIOMETRIZE_DEVICES", devices); }

    public void Dispose() { Directory.Delete(devices, true); }

    private void Camera(string name, int width, int height)
    {
        string dir = Path.Combine(devices, "camera", name);
        Directory.CreateDirectory(dir);
        using (var image = new Bitmap(width, height))
        using (var g = Graphics.FromImage(image))
        {
            g.Clear(Color.Blue);
            g.FillRectangle(Brushes.Red, 0, 0, width / 2, height);
            image.Save(Path.Combine(dir, "frame.png"), ImageFormat.Png);
        }
    }

    [Fact]
    public void Cameras_AreListedWithTheirResolutions()
    {
        Camera("Cam A", 640, 480);
        Camera("Cam B", 800, 600);
        var capture = new CalrilixCamCapture();
        Assert.Equal(new[] { "Cam A", "Cam B" }, capture.GetListVideoCapture().Select(c => c.Nombre));
        Assert.Equal(new[] { "800 x 600", "400 x 300" }, capture.GetResolutions(1).Select(r => r.Nombre));
        Assert.NotNull(capture.getDev(0));
    }

    [Fact]
    public void Getimagenrroll_GivesTheFrameAsJpegAndA200PixelThumbnail()
    {
        Camera("Cam A", 640, 480);
        var capture = new CalrilixCamCapture { Timeout = 5 };
        capture.GetListVideoCapture();
        capture.GetResolutions(0);
        byte[] photo = capture.Getimagenrroll(1, out var errors, out byte[] thumbnail);
        Assert.Empty(errors);
        using (var image = Image.FromStream(new MemoryStream(photo)))
        {
            Assert.Equal(ImageFormat.Jpeg, image.RawFormat);
            Assert.Equal(new Size(320, 240), image.Size);
        }
        using (var image = new Bitmap(new MemoryStream(thumbnail)))
        {
            Assert.Equal(new Size(200, 200), image.Size);
            // The crop starts at x 80 of the 320-wide frame: red left of x 80 in it, blue right.
            Assert.True(image.GetPixel(40, 100).R > 200);
            Assert.True(image.GetPixel(160, 100).B > 200);
        }
    }

    [Fact]
    public void Getimagenrroll_WithNoFrameTimesOut()
    {
        Directory.CreateDirectory(Path.Combine(devices, "camera", "Cam A"));
        var capture = new CalrilixCamCapture { Timeout = 2 };
        capture.GetListVideoCapture();
        Assert.NotNull(capture.getDev(0));
        Assert.Null(capture.Getimagenrroll(-1, out var errors, out _));
        Assert.Equal(new[] { "Tiempo de espera agotado para capturar la foto." }, errors);
    }

    [Fact]
    public void Getimagenrroll_WithNoCameraChosenGivesNull()
    {
        Assert.Null(new CalrilixCamCapture().Getimagenrroll(0, out _, out _));
    }
}
