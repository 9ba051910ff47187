/*
 * Tests the IDepad Device against a pad file, epad/"ePad-Ink 0001"/pad.txt, under a per-test
 * folder named by BIOMETRIZE_DEVICES. Pad writes 40 pen points followed by the given lines, which
 * choose a button or an answer. Rewriting the file between calls changes what the same device sees
 * next. The tests cover image type and size, cancelling, the quality range, ATDP answers, and a
 * missing pad.
 */
using System.Text;
using IDepad;
using IDepad.Enums;
using Xunit;

public class DeviceTests : IDisposable
{
    private readonly string devices = Path.Combine(Path.GetTempPath(), "epad" + Guid.NewGuid().ToString("N"));

    public DeviceTests() { Directory.CreateDirectory(devices); Environment.SetEnvironmentVariable("BIOMETRIZE_DEVICES", devices); }

    public void Dispose() { Directory.Delete(devices, true); }

    private void Pad(params string[] lines)
    {
        // The device reports its Name as "0001", the part of this folder name after the space.
        string dir = Path.Combine(devices, "epad", "ePad-Ink 0001");
        Directory.CreateDirectory(dir);
        // The 40 points run from x 10 to 127 in steps of 3, with y between 20 and 26.
        File.WriteAllLines(Path.Combine(dir, "pad.txt"), Enumerable.Range(0, 40).Select(i => $"point {10 + i * 3} {20 + i % 7}").Concat(lines));
    }

    [Fact]
    public void Capture_GivesTheSignatureInTheTypeAndSizeChosen()
    {
        Pad("button OK");
        using var device = new Device { WidthSign = 200, HeightSign = 100, QualitySign = 80, TypeImage = TypeImage.Jpeg };
        var response = device.Capture();
        Assert.Equal("0001", device.Name);
        // FF D8 is the start of JPEG data.
        Assert.Equal(new byte[] { 0xFF, 0xD8 }, response.DataImage.Take(2));
        Assert.Equal((200, 100, 80, TypeImage.Jpeg), (response.WidthSign, response.HeightSign, response.QualitySign, response.TypeImage));
        // Changing TypeImage on the same device takes effect on the next Capture, which then
        // returns GIF data.
        device.TypeImage = TypeImage.Gif;
        Assert.Equal("GIF8", Encoding.ASCII.GetString(device.Capture().DataImage, 0, 4));
    }

    [Fact]
    public void Capture_IsCanceledWhenTheSignerCancels_AndTheQualityMustBeAPercentage()
    {
        Pad("button Cancel");
        using var device = new Device();
        Assert.Equal(ErrorCode.CaptureCanceled, Assert.Throws<DeviceException>(() => device.Capture()).ErrorCode);
        // 101 is refused when it is set, not at capture.
        var invalid = Assert.Throws<DeviceException>(() => device.QualitySign = 101);
        Assert.Equal("The QualitySign value must be between 0 and 100.", invalid.Message);
        // An ErrorCode cast from the number 7 describes itself as "7".
        Assert.Equal("7", ((ErrorCode)7).GetDescription());
    }

    [Fact]
    public void AceptAtdp_GivesThePadUsersAnswer_AndFalseWhenNoneComes()
    {
        using var device = new Device { TimeoutAceptAtdp = 1 };
        // The same device reads the rewritten pad file on each call.
        Pad("answer Accept");
        Assert.True(device.AceptAtdp("Autorizo el tratamiento de mis datos"));
        Pad("answer Decline");
        Assert.False(device.AceptAtdp("Autorizo el tratamiento de mis datos."));
        // With no answer line, the call returns false once TimeoutAceptAtdp runs out instead of
        // throwing, even for a 400-character text.
        Pad();
        Assert.False(device.AceptAtdp(new string('x', 400)));
    }

    [Fact]
    public void APadThatIsNotConnected_GivesTheDeviceErrors()
    {
        // No pad folder exists here, so both calls fail with RetryLimitExceeded.
        using var device = new Device();
        Assert.Equal(ErrorCode.RetryLimitExceeded, Assert.Throws<DeviceException>(() => device.Capture()).ErrorCode);
        Assert.Equal(ErrorCode.RetryLimitExceeded, Assert.Throws<DeviceException>(() => device.AceptAtdp("texto")).ErrorCode);
    }
}
