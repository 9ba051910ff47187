using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using Calrilix.FingerM34x4x2;
using Xunit;

public class ReaderM3Tests : DevicesFolder
{
    // An 8-bit PGM whose rows get darker downwards; the first byte of each row tells the image.
    private static void Pgm(string file, int width, int height, byte mark)
    {
        using (var w = new BinaryWriter(File.Create(file)))
        {
            w.Write(Encoding.ASCII.GetBytes($"P5\n{width} {height}\n255\n"));
            for (int y = 0; y < height; y++)
                for (int x = 0; x < width; x++) w.Write(x == 0 ? mark : (byte)(255 - y * 255 / height));
        }
    }

    [Fact]
    public void Scanners_AreListedByModel()
    {
        Reader("cg4", "CS500e-A1");
        Reader("cg4", "CSD450-B2");
        var reader = new ReaderM3("");
        var scanners = reader.getScaners(out var errors);
        Assert.Empty(errors);
        Assert.Equal(new[] { "CS500E", "CSD450" }, scanners.Select(s => s.Name));
        Assert.Same(scanners[0], reader.getFirstScaner());
    }

    [Fact]
    public void GetImageEnroll_GivesEachSlapAndTheThumbsAsBmp()
    {
        string dir = Reader("cg4", "CS500e-A1");
        Pgm(Path.Combine(dir, "right.pgm"), 160, 100, 11);
        Pgm(Path.Combine(dir, "left.pgm"), 160, 100, 22);
        Pgm(Path.Combine(dir, "thumbs.pgm"), 120, 80, 33);
        var reader = new ReaderM3("");
        reader.getScaners(out _);
        scanner first = reader.getFirstScaner();
        Assert.True(reader.init(first, out var errors));
        foreach (var (type, mark, size) in new[] { (Commons.TypeImage.RIGTH_HAND, 11, new Size(160, 100)),
            (Commons.TypeImage.LEFT_HAND, 22, new Size(160, 100)), (Commons.TypeImage.THUMB, 33, new Size(120, 80)) })
        {
            byte[] bmp = reader.GetImageEnroll(first, type, 4, out errors);
            Assert.Empty(errors);
            using (var image = new Bitmap(new MemoryStream(bmp)))
            {
                Assert.Equal(size, image.Size);
                // The scanner's image comes upside down: its first row is the bitmap's last.
                Assert.Equal(mark, image.GetPixel(0, size.Height - 1).R);
                Assert.True(image.GetPixel(5, 0).R < image.GetPixel(5, size.Height - 1).R);
            }
        }
        // With nothing on the scanner the capture ends at its timeout, with no image.
        File.Delete(Path.Combine(dir, "thumbs.pgm"));
        reader.timeout = 1;
        Assert.Null(reader.GetImageEnroll(first, Commons.TypeImage.THUMB, 2, out errors));
        Assert.Contains("Tiempo de espera agotado para capturar la Huella.", errors);
        Assert.True(reader.abort(first, out errors));
        Assert.True(reader.uinit(first, out errors));
        Assert.False(reader.uinit(first, out errors));
    }

    [Fact]
    public void Init_OfAMissingScannerFails()
    {
        var reader = new ReaderM3("");
        Assert.Empty(reader.getScaners(out _));
        Assert.False(reader.init(new scanner(0, "CS500E"), out var errors));
        Assert.Equal("Call CG4_M_Main_Initialize return code = CG4_ERR_NO_DEVICE", Assert.Single(errors));
    }
}
