using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Threading;
using Calrilix.Printer;
using Xunit;

// Needs the CUPS queue "PDF" (cups-pdf) as the default printer, as .ci/run sets it up; cups-pdf
// writes each job into ~/PDF.
public class PrinterTests
{
    private static readonly string Output = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF");

    private static int Jobs() => Directory.Exists(Output) ? Directory.GetFiles(Output).Length : 0;

    private static void WaitForJob(int before)
    {
        for (int i = 0; i < 100 && Jobs() <= before; i++) Thread.Sleep(200);
        Assert.True(Jobs() > before, "no job reached the PDF queue");
    }

    [Fact]
    public void Printers_AreListedWithTheDefaultMarked_AndAnUnknownOneIsRefused()
    {
        var printer = new DefaultPrinter(Path.GetTempPath() + "/");
        var printers = printer.GetPrintersConncetd();
        Assert.Contains(printers, p => p.Name_printer == "PDF" && p.IsDefault);
        Assert.Equal("PDF", printer.GetPrinter(-1).Name_printer);
        Assert.Equal("Printer device not found", Assert.Throws<IOException>(() => printer.print(new byte[] { 1 }, DefaultPrinter.DocumentType.PNG, 99)).Message);
    }

    [Fact]
    public void AnImageAndAPdfArePrintedToTheQueue()
    {
        var printer = new DefaultPrinter(Path.GetTempPath() + "/");
        using (var bmp = new Bitmap(120, 60))
        using (var ms = new MemoryStream())
        {
            using (var g = Graphics.FromImage(bmp)) g.Clear(Color.Blue);
            bmp.Save(ms, ImageFormat.Png);
            int before = Jobs();
            printer.print(ms.ToArray(), DefaultPrinter.DocumentType.PNG, -1);
            WaitForJob(before);
        }
        string pdf = Directory.GetFiles(Output).OrderBy(File.GetLastWriteTime).Last();
        int count = Jobs();
        printer.print(File.ReadAllBytes(pdf), DefaultPrinter.DocumentType.PDF, -1);
        WaitForJob(count);
        using (var page = Image.FromFile(Path.GetTempPath() + "/test.bmp"))
            Assert.True(page.Width > 1000, "the PDF page is rendered at 500 dpi");
    }
}
