/*
 * Tests Signpad against pad folders under a temporary devices folder named by BIOMETRIZE_DEVICES,
 * with a "work" subfolder given to Signpad. Pad writes signpad/<serial>/pad.txt: a "type" line
 * followed by pen events. Stroke makes point lines, and Ok, Retry and Cancel are taps on the pad's
 * buttons. The tests cover listing, the BMP result, Retry, Cancel, an unsupported model, and the
 * timeout after the last point.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using Calrilix.Signpad;
using Xunit;

public class SignpadTests : IDisposable
{
    /// <summary>
    /// xUnit creates a new instance for each test, so each test gets its own empty folder and
    /// starts with no pads.
    /// </summary>
    private readonly string devices = Path.Combine(Path.GetTempPath(), "pads" + Guid.NewGuid().ToString("N"));
    private readonly string work;

    public SignpadTests()
    {
        work = Path.Combine(devices, "work");
        Directory.CreateDirectory(work);
        // The variable is set before any Signpad is built in the tests.
        Environment.SetEnvironmentVariable("BIOMETRIZE_DEVICES", devices);
    }

    /// <summary>
    /// The recursive delete removes the pad files and whatever Signpad wrote into the work folder.
    /// </summary>
    public void Dispose() { Directory.Delete(devices, true); }

    private void Pad(string serial, int type, params string[] pen)
    {
        string dir = Path.Combine(devices, "signpad", serial);
        Directory.CreateDirectory(dir);
        // Calling Pad again with the same serial overwrites that pad's file.
        File.WriteAllLines(Path.Combine(dir, "pad.txt"), new[] { "type " + type }.Concat(pen));
    }

    // A stroke of n points from (x, y) to the right, 4 ms apart.
    private static string[] Stroke(int n, int x, int y) =>
        Enumerable.Range(0, n).Select(i => $"point {x + i} {y + i % 7} 512 {i * 4}").ToArray();

    /// <summary>
    /// The three buttons differ only in x (50 Cancel, 150 Retry, 250 OK), all at y 20.
    /// </summary>
    private const string Ok = "tap 250 20", Retry = "tap 150 20", Cancel = "tap 50 20";

    [Fact]
    public void ConnectedPads_AreListedWithIdSerialAndType_AndNoneThrows()
    {
        // The Signpad is created before any pad exists, so the first listing throws. The later
        // listing sees pads added afterwards.
        var signpad = new Signpad(work);
        Assert.Equal("No se encontraron dispositivos de firma conectados",
            Assert.Throws<Exception>(() => signpad.GetSignDevicesConncetd()).Message);
        Pad("A100", 1);
        Pad("B200", 11);
        var pads = signpad.GetSignDevicesConncetd();
        // Ids start at 0 and follow the order of the listing.
        Assert.Equal(new[] { 0, 1 }, pads.Select(p => p.Id));
        Assert.Equal(new[] { "A100", "B200" }, pads.Select(p => p.SerialNumber));
        // Type 11, written for B200, maps to the Omega model.
        Assert.Equal(SignPad.padModel.Omega, signpad.getDevice(1).PadModel);
        // An id with no pad gives null, not an exception.
        Assert.Null(signpad.getDevice(5));
    }

    [Fact]
    public void GetSignImage_ReturnsTheSignatureBmpWhenOkIsPressed()
    {
        // 80 points 4 ms apart span 0 to 316 ms, long enough for OK to be accepted.
        Pad("A100", 2, Stroke(80, 40, 80).Append(Ok).ToArray());
        byte[] bmp = new Signpad(work).GetSignImage(0);
        Assert.NotNull(bmp);
        Assert.Equal((byte)'B', bmp[0]);
        Assert.Equal((byte)'M', bmp[1]);
        using (var image = new Bitmap(new MemoryStream(bmp)))
        {
            // The width is 300 whatever the stroke's own extent. Column 150 is the middle, and
            // some row there must be dark.
            Assert.Equal(300, image.Width);
            Assert.Contains(Enumerable.Range(0, image.Height), y => image.GetPixel(150, y).R < 128);
        }
    }

    [Fact]
    public void GetSignImage_RetryClearsAndTooShortASignatureIsNotAccepted()
    {
        // 20 points at 250 Hz are under 0.2 s: OK is refused and the capture goes on; after
        // Retry only the new stroke makes the image, here a straight line as high as one pixel.
        var pen = Stroke(20, 40, 80).Append(Ok).Append(Retry)
            .Concat(Enumerable.Range(0, 60).Select(i => $"point {100 + i} 90 512 {i * 4}")).Append(Ok);
        // The first stroke spans only 0 to 76 ms. The second stroke keeps y at 90, so only it can
        // produce a one-pixel-high image.
        Pad("A100", 1, pen.ToArray());
        byte[] bmp = new Signpad(work).GetSignImage(0);
        using (var image = new Bitmap(new MemoryStream(bmp)))
            Assert.Equal(1, image.Height);
    }

    [Fact]
    public void GetSignImage_GivesNullOnCancel_AndThrowsForAModelOtherThanSigma()
    {
        Pad("A100", 1, Stroke(80, 40, 80).Append(Cancel).ToArray());
        // Type 21 is refused with an exception even though its pen data ends with OK.
        Pad("B200", 21, Stroke(80, 40, 80).Append(Ok).ToArray());
        var signpad = new Signpad(work);
        Assert.Null(signpad.GetSignImage(0));
        Assert.Equal("Dispositivo no soportado.", Assert.Throws<Exception>(() => signpad.GetSignImage(1)).Message);
    }

    [Fact]
    public void GetSignImage_GivesNull15SecondsAfterTheLastPoint()
    {
        // There is no button tap at all, so only the timeout can end the capture.
        Pad("A100", 1, Stroke(80, 40, 80));
        var started = DateTime.Now;
        Assert.Null(new Signpad(work).GetSignImage(0));
        // The bound is 14 s rather than 15, to allow for timer slack. Only a lower bound is
        // checked.
        Assert.True(DateTime.Now - started >= TimeSpan.FromSeconds(14));
    }
}
