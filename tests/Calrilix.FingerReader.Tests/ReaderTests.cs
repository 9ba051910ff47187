using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using Calrilix.FingerReader;
using Calrilix.FingerReader.Secugen;
using Xunit;

public class ReaderTorvinixTests : DevicesFolder
{
    private byte[] Enroll(ReaderTorvinix reader, int finger, out byte[] image, out List<string> errors)
    {
        string sensor = Path.Combine(Reader("torvinix", "TV-1"), "finger.bmp");
        File.Delete(sensor);
        var later = FingerLater(sensor, finger);
        byte[] template = reader.GetenrollTemplate(out errors, out image, out _, ImageFormatTorvinix.BMP);
        later.Join();
        return template;
    }

    [Fact]
    public void GetenrollTemplate_GivesTheBmpAndATemplateThatVerifiesTheSameFingerOnly()
    {
        Reader("torvinix", "TV-1");
        // No TimeOut set: the reader waits its default of 10 seconds.
        var reader = new ReaderTorvinix();
        Assert.True(reader.getScaner());
        reader.init(out var errors, Operation.GetTemplate);
        Assert.Empty(errors);
        byte[] first = Enroll(reader, 1, out byte[] image, out errors);
        Assert.Empty(errors);
        Assert.Equal("BM", Encoding.ASCII.GetString(image, 0, 2));
        byte[] again = Enroll(reader, 1, out _, out errors);
        byte[] other = Enroll(reader, 2, out _, out errors);
        Assert.True(reader.Verification(first, again, out errors));
        Assert.Empty(errors);
        Assert.False(reader.Verification(first, other, out errors));
        reader.Uinit(out errors);
        Assert.Empty(errors);
    }

    [Fact]
    public void GetenrollTemplateEx_EnrolsFromSeveralCaptures()
    {
        Finger(Path.Combine(Reader("torvinix", "TV-1"), "finger.bmp"), 3);
        var reader = new ReaderTorvinix { TimeOut = 20 };
        reader.init(out var errors, Operation.GetTemplateEx);
        byte[] template = reader.GetenrollTemplateEx(4, out errors, out byte[] image, out float quality, ImageFormatTorvinix.BMP);
        reader.abort();
        Assert.Empty(errors);
        Assert.NotNull(template);
        Assert.True(quality >= 40);
        Assert.Equal("BM", Encoding.ASCII.GetString(image, 0, 2));
        Assert.True(reader.Verification(template, template, out _));
    }

    [Fact]
    public void NoFinger_GivesTheTimeoutError_AndNoScannerIsReported()
    {
        var reader = new ReaderTorvinix { TimeOut = 1 };
        Assert.False(reader.getScaner());
        reader.init(out var errors, Operation.GetTemplate);
        Assert.Contains("No se encontró ningun dispositivo de captura de huella Conectado", errors);
        reader.Uinit(out _);
        Reader("torvinix", "TV-1");
        reader.init(out errors, Operation.GetTemplate);
        reader.GetenrollTemplate(out errors, out _, out _, ImageFormatTorvinix.BMP);
        Assert.Contains("Tiempo de espera agotado para capturar la Huella.", errors);
        // The timeout may pass before the capture starts; the capture then still ends.
        reader.init(out errors, Operation.GetTemplate);
        Thread.Sleep(1500);
        reader.GetenrollTemplate(out errors, out _, out _, ImageFormatTorvinix.BMP);
        Assert.Contains("Tiempo de espera agotado para capturar la Huella.", errors);
    }
}

public class SecugenReaderTests : DevicesFolder
{
    [Fact]
    public void FirstReader_HasItsPaddedSerial()
    {
        Assert.Null(new SecugenReader().getfirstScaner());
        Reader("secugen", "H58160800123");
        Assert.Equal("H58160800123\0\0\0\0", new SecugenReader().getfirstScaner().SN);
    }

    [Fact]
    public void Capture_GivesImageAndTemplate_AndTwoFingersMergeIntoOneTemplate()
    {
        string sensor = Path.Combine(Reader("secugen", "SG-1"), "finger.bmp");
        var reader = new SecugenReader();
        reader.init();
        Finger(sensor, 1);
        byte[] first = reader.GetImageEnroll(out var errors, out byte[] image, out int quality);
        Assert.Empty(errors);
        Assert.Equal("BM", Encoding.ASCII.GetString(image, 0, 2));
        Finger(sensor, 2);
        byte[] second = reader.GetImageEnroll(out errors, out _, out _);
        Finger(sensor, 5);
        byte[] third = reader.GetImageEnroll(out errors, out _, out _);
        reader.uinit();

        byte[] both = reader.getTemplatefortwofingers(first, second);
        Assert.True(Secugen.Sdk.FingerSensor.Match(both, first));
        Assert.True(Secugen.Sdk.FingerSensor.Match(both, second));
        Assert.False(Secugen.Sdk.FingerSensor.Match(both, third));
    }

    [Fact]
    public void Capture_WithoutAFingerTimesOut()
    {
        Reader("secugen", "SG-1");
        var reader = new SecugenReader { TimeOut = 1 };
        reader.init();
        Assert.Null(reader.GetImageEnroll(out var errors, out _, out _));
        Assert.Equal(new[] { "Tiempo de espera agotado para capturar la Huella." }, errors);
    }
}
