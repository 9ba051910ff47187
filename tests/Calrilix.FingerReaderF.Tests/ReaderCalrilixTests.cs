using System.IO;
using System.Text;
using Calrilix.FingerReaderF;
using Xunit;

public class ReaderCalrilixTests : DevicesFolder
{
    [Fact]
    public void GetImageEnrroll_GivesTheFingerAsBmp()
    {
        // No timeout set: the reader waits its default of 10 seconds.
        var reader = new ReaderCalrilix();
        Assert.False(reader.DeviceConnected);
        string sensor = Path.Combine(Reader("futronic", "FS80"), "finger.bmp");
        Assert.True(reader.DeviceConnected);
        var later = FingerLater(sensor, 1);
        byte[] image = reader.GetImageEnrroll(out var errors);
        later.Join();
        Assert.Empty(errors);
        Assert.Equal("BM", Encoding.ASCII.GetString(image, 0, 2));
    }

    [Fact]
    public void GetImageEnrroll_WithoutAFingerTimesOut()
    {
        Reader("futronic", "FS80");
        var reader = new ReaderCalrilix { timeout = 1 };
        Assert.True(reader.DeviceConnected);
        Assert.Null(reader.GetImageEnrroll(out var errors));
        Assert.Contains("Tiempo de espera agotado para capturar la Huella.", errors);
    }
}
