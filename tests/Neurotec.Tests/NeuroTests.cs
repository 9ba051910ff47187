using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;
using Calrilix.Neuro.Funciones;
using Neurotec.Biometrics;
using Neurotec.Biometrics.Tools;
using Neurotec.Images;
using Xunit;

public static class GrayImages
{
    // An 8-bit grey bitmap whose pixels the function gives.
    public static Bitmap Make(int width, int height, Func<int, int, int> value)
    {
        var bmp = new Bitmap(width, height, PixelFormat.Format8bppIndexed);
        ColorPalette palette = bmp.Palette;
        for (int i = 0; i < 256; i++) palette.Entries[i] = Color.FromArgb(i, i, i);
        bmp.Palette = palette;
        BitmapData data = bmp.LockBits(new Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, bmp.PixelFormat);
        for (int y = 0; y < height; y++)
        {
            byte[] row = new byte[width];
            for (int x = 0; x < width; x++) row[x] = (byte)Math.Max(0, Math.Min(255, value(x, y)));
            Marshal.Copy(row, 0, data.Scan0 + y * data.Stride, width);
        }
        bmp.UnlockBits(data);
        return bmp;
    }

    public static NGrayscaleImage Stripes(double degrees) =>
        (NGrayscaleImage)NImage.FromBitmap(Make(256, 256, (x, y) =>
            (int)(128 + 100 * Math.Sin((x * Math.Sin(degrees * Math.PI / 180) + y * Math.Cos(degrees * Math.PI / 180)) / 3))));

    public static byte[] Bmp(Bitmap bitmap)
    {
        using (var ms = new MemoryStream()) { bitmap.Save(ms, ImageFormat.Bmp); return ms.ToArray(); }
    }
}

public class FuncionesNeuroTests
{
    private static readonly byte[] Finger = GrayImages.Bmp(GrayImages.Make(256, 320, (x, y) => (x + y) % 8 < 4 ? 40 : 200));

    [Fact]
    public void TheLicenceServerRefuses_SoTemplatesFailWithTheExtractionError()
    {
        Assert.StartsWith("-Problema al obtener la licencia", Licencia.getLicense());
        var neuro = new FuncionesNeuro();
        var error = Assert.Throws<Exception>(() => neuro.CreaNTemplate(new Dictionary<MuestraBiometrica, byte[]> { { MuestraBiometrica.Dedo_DIN, Finger } }));
        Assert.Equal("Error Extracción: NotActivated", error.Message);
        // No sample at all is a subject with nothing to extract.
        error = Assert.Throws<Exception>(() => neuro.CreaNTemplate(new Dictionary<MuestraBiometrica, byte[]>()));
        Assert.Equal("Error Extracción: BadObject", error.Message);
    }

    [Fact]
    public void SplitFingers_OfOneSlap_FailsWithTheSegmentationError()
    {
        var neuro = new FuncionesNeuro();
        var error = Assert.Throws<Exception>(() => neuro.SplitFingers(new Dictionary<TipoMuestra, byte[]> { { TipoMuestra.Rigth, Finger } }, out _));
        Assert.Equal("Error Extracción: NotActivated", error.Message);
    }

    [Fact]
    public void ObtenerImagen_GivesA320By240JpegPreview()
    {
        string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".png");
        using (var photo = new Bitmap(800, 600)) { using (var g = Graphics.FromImage(photo)) g.Clear(Color.Orange); photo.Save(file, ImageFormat.Png); }
        byte[] jpeg = new FuncionesNeuro().ObtenerImagen(file);
        File.Delete(file);
        using (var preview = Image.FromStream(new MemoryStream(jpeg)))
        {
            Assert.Equal(ImageFormat.Jpeg, preview.RawFormat);
            Assert.Equal(new Size(320, 240), preview.Size);
            Assert.True(((Bitmap)preview).GetPixel(160, 120).R > 200);
        }
    }
}

public class ToolsTests
{
    [Fact]
    public void Nfiq_RatesClearRidgesAboveAFlatImage()
    {
        Assert.Equal(NfiqQuality.Excellent, Nfiq.Compute(GrayImages.Stripes(0)));
        var flat = (NGrayscaleImage)NImage.FromBitmap(GrayImages.Make(128, 128, (x, y) => 120 + (x * 7 + y * 3) % 5));
        Assert.Equal(NfiqQuality.Poor, Nfiq.Compute(flat));
        Assert.Throws<ArgumentNullException>(() => Nfiq.Compute(null));
    }

    [Fact]
    public void NFClassifier_TellsThePatternFromTheRidges()
    {
        var classifier = new NFClassifier();
        Assert.Equal(NFPatternClass.PlainArch, classifier.Classify(GrayImages.Stripes(0), out double confidence));
        Assert.True(confidence > 90);
        Assert.Equal(NFPatternClass.RightSlantLoop, classifier.Classify(GrayImages.Stripes(45)));
        Assert.Equal(NFPatternClass.LeftSlantLoop, classifier.Classify(GrayImages.Stripes(-45)));
        Assert.Equal(NFPatternClass.TentedArch, classifier.Classify(GrayImages.Stripes(90)));
        var rings = (NGrayscaleImage)NImage.FromBitmap(GrayImages.Make(256, 256, (x, y) =>
            (int)(128 + 100 * Math.Sin(Math.Sqrt((x - 128) * (x - 128) + (y - 128) * (y - 128)) / 3))));
        Assert.Equal(NFPatternClass.Whorl, classifier.Classify(rings));
    }

    [Fact]
    public void LibraryInfo_ComesFromTheNativeModule()
    {
#pragma warning disable CS0618
        var info = NBiometricTools.GetInfo();
#pragma warning restore CS0618
        Assert.Equal(new Version(4, 1, 0, 0), info.Version);
        Assert.Equal("NBiometricTools", NBiometricTools.NativeModule.Name);
        Assert.Equal("Nfiq", Nfiq.NativeType.Name);
    }
}
