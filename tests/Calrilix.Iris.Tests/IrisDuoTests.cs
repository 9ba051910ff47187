using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Threading;
using Calrilix.Iris;
using Iddk2000DotNet;
using Xunit;

public class IrisDuoTests : IDisposable
{
    private const int Both = 3;
    private readonly string devices = Path.Combine(Path.GetTempPath(), "iris" + Guid.NewGuid().ToString("N"));

    public IrisDuoTests() { Directory.CreateDirectory(devices); Environment.SetEnvironmentVariable("BIOMETRIZE_DEVICES", devices); }

    public void Dispose() { Directory.Delete(devices, true); }

    // The eyes of a person (right and left differ), or a flat grey.
    private string Camera(string name, int person, bool flat = false)
    {
        string dir = Path.Combine(devices, "iris", name);
        Directory.CreateDirectory(dir);
        foreach (string eye in new[] { "right", "left" })
            if (flat)
                using (var bmp = new Bitmap(640, 480))
                {
                    using (var g = Graphics.FromImage(bmp)) g.Clear(Color.FromArgb(128, 128, 128));
                    bmp.Save(Path.Combine(dir, eye + ".png"), ImageFormat.Png);
                }
            else DevicesFolder.Eye(Path.Combine(dir, eye + ".png"), person * 2 + (eye == "left" ? 1 : 0), 640, 480);
        return dir;
    }

    // The template the camera makes of what it sees, as an enrolment on the device gives it.
    private static byte[] TemplateOf(string name)
    {
        var device = new Iddk2000APIs();
        device.OpenDevice(name);
        device.InitCamera(null, null);
        var done = new ManualResetEvent(false);
        device.StartCapture(IddkCaptureMode.IDDK_CM_NORMAL, 1, IddkQualityMode.AUTO_MODE, IddkCaptureOperationMode.COM_DEDUPLICATION,
            IddkEyeSubtype.EYE_BOTH, true, (p, i, s, e) => done.Set(), null);
        done.WaitOne();
        var template = new IddkDataBuffer();
        device.GetResultTemplate(template);
        device.CloseDevice();
        return template.Data;
    }

    [Fact]
    public void Devices_AreListed_AndNoneIsReported()
    {
        var iris = new CalrilixIrisDuo(10, 10);
        Assert.False(iris.GetScaner(out var errors));
        Assert.Contains("No se encontro ningun dispositivo CalrilixIrisDuo conectado", errors);
        Camera("IRIS-1", 0);
        Assert.True(iris.GetScaner(out errors));
        Assert.Equal("IRIS-1", Assert.Single(iris.ObtenerDispositivos(out errors)).Name);
    }

    [Fact]
    public void GetenrollTemplate_GivesBothEyesAsBmp()
    {
        Camera("IRIS-1", 0);
        var iris = new CalrilixIrisDuo(10, 10);
        iris.init(out var errors);
        Assert.Empty(errors);
        iris.GetenrollTemplate(Both, out errors, out List<byte[]> images, out _);
        iris.DetenerCaptura(out var stopErrors);
        Assert.Empty(errors);
        Assert.Empty(stopErrors);
        Assert.Equal(2, images.Count);
        foreach (byte[] image in images)
            using (var bmp = Image.FromStream(new MemoryStream(image)))
            {
                Assert.Equal(ImageFormat.Bmp, bmp.RawFormat);
                Assert.Equal(new Size(640, 480), bmp.Size);
            }
        // With no eye seen the capture is aborted at the timeout, and says so.
        foreach (string file in Directory.GetFiles(Path.Combine(devices, "iris", "IRIS-1"))) File.Delete(file);
        iris.TimeOut = 1;
        iris.init(out errors);
        iris.GetenrollTemplate(Both, out errors, out images, out _);
        Assert.Empty(images);
        Assert.Contains(errors, e => e.StartsWith("Captura Abortada"));
    }

    [Fact]
    public void Verification_MatchesTheSameEyesOnly()
    {
        Camera("IRIS-1", 0);
        byte[] same = TemplateOf("IRIS-1");
        var iris = new CalrilixIrisDuo(10, 10);
        iris.init(out var errors);
        Assert.True(iris.Verification(Both, same, out errors, out var quality));
        Assert.Empty(errors);
        Assert.Equal(2, quality.Count);
        // Other people's eyes share the layout (dark pupil, white round the iris), not the iris.
        for (int person = 1; person <= 6; person++)
        {
            Camera("IRIS-2", person);
            iris.init(out errors);
            Assert.False(iris.Verification(Both, TemplateOf("IRIS-2"), out errors, out _), "person " + person);
            Assert.Empty(errors);
        }
    }

    [Fact]
    public void Verification_RefusesEyesUnderTheQualityThresholds()
    {
        Camera("IRIS-1", 0, flat: true);
        var iris = new CalrilixIrisDuo(30, 30);
        iris.init(out var errors);
        Assert.False(iris.Verification(Both, new byte[64], out errors, out _));
        Assert.Contains("La calidad de la imagen es muy baja", errors);
    }

    [Fact]
    public void Verification_ReportsTheTimeoutWhenNoEyeIsSeen_AndTheNextInitForgetsIt()
    {
        string camera = Camera("IRIS-1", 0);
        byte[] template = TemplateOf("IRIS-1");
        foreach (string file in Directory.GetFiles(camera)) File.Delete(file);
        var iris = new CalrilixIrisDuo(10, 10) { TimeOut = 1 };
        iris.init(out var errors);
        Assert.False(iris.Verification(Both, new byte[64], out errors, out _));
        Assert.Contains("Tiempo Expirado", errors);
        // The next verification reports its own errors only.
        Camera("IRIS-1", 0);
        Assert.True(iris.Verification(Both, template, out errors, out _));
        Assert.Empty(errors);
        iris.DetenerCaptura(out _);
        Camera("IRIS-1", 0);
        iris.init(out errors);
        Assert.True(iris.Verification(Both, TemplateOf("IRIS-1"), out errors, out _));
        Assert.Empty(errors);
    }
}
