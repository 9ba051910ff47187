/*
 * Prints through DefaultPrinter into the cups-pdf queue and checks what reached paper. WaitForJob
 * detects a finished job by counting files in the output folder, so it needs the count taken just
 * before each print call. PrintedPage then turns the newest file into a 20 dpi bitmap with
 * pdftoppm, and Near compares pixels with some colour tolerance. Because PrintedPage always reads
 * the newest file, the checks must follow their own print call.
 */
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
    /// <summary>
    /// Nothing here deletes files from this folder, so every check compares against a count taken
    /// just before its print.
    /// </summary>
    private static readonly string Output = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF");

    /// <summary>
    /// A folder that does not exist yet counts as 0, so the very first job in a fresh home folder
    /// still shows up as an increase.
    /// </summary>
    private static int Jobs() => Directory.Exists(Output) ? Directory.GetFiles(Output).Length : 0;

    private static void WaitForJob(int before)
    {
        // This polls at most 100 times with 200 ms between polls, about 20 s in all. It stops as
        // soon as the count passes the earlier value.
        for (int i = 0; i < 100 && Jobs() <= before; i++) Thread.Sleep(200);
        // The count is checked again after the loop, so a timeout fails here with the message
        // instead of letting the test read a stale page.
        Assert.True(Jobs() > before, "no job reached the PDF queue");
    }

    [Fact]
    public void Printers_AreListedWithTheDefaultMarked_AndAnUnknownOneIsRefused()
    {
        var printer = new DefaultPrinter(Path.GetTempPath() + "/");
        var printers = printer.GetPrintersConncetd();
        Assert.Contains(printers, p => p.Name_printer == "PDF" && p.IsDefault);
        // Index -1 selects the default printer, the same one marked IsDefault in the list above.
        Assert.Equal("PDF", printer.GetPrinter(-1).Name_printer);
        // The expected message is the device error, even though one byte is not a real PNG.
        Assert.Equal("Printer device not found", Assert.Throws<IOException>(() => printer.print(new byte[] { 1 }, DefaultPrinter.DocumentType.PNG, 99)).Message);
    }

    // The last job's page as cups-pdf wrote it, rendered at 20 dpi: a pixel is 1/20 inch.
    private static Bitmap PrintedPage()
    {
        // With -singlefile, pdftoppm writes its image to the given root plus ".png", and that name
        // is what the loop waits for.
        string job = Directory.GetFiles(Output).OrderBy(File.GetLastWriteTime).Last(), png = Path.GetTempFileName();
        // Converting is retried for up to 50 × 200 ms, about 10 s, because a PDF still being
        // written yields no image.
        for (int i = 0; i < 50 && !File.Exists(png + ".png"); i++) // until cups-pdf has written the whole job
        {
            Thread.Sleep(200);
            using (var p = Process.Start(new ProcessStartInfo("pdftoppm", $"-r 20 -png -singlefile \"{job}\" \"{png}\"") { UseShellExecute = false, RedirectStandardError = true }))
                p.WaitForExit();
        }
        // The bitmap is loaded from bytes in memory, so the .png file can be deleted straight
        // after without being held open.
        var page = new Bitmap(new MemoryStream(File.ReadAllBytes(png + ".png")));
        File.Delete(png + ".png");
        return page;
    }

    // Printing may shift a colour a little.
    private static void Near(Color expected, Color pixel) => Assert.True(Math.Abs(expected.R - pixel.R) + Math.Abs(expected.G - pixel.G) + Math.Abs(expected.B - pixel.B) < 60, $"{expected} expected, {pixel} printed");

    // A one-page Letter PDF with a red square from 3 to 5 inches across and 4 to 6 inches down.
    private static byte[] SquarePdf()
    {
        // This fills a red (1 0 0 rg) 144×144 point rectangle at x 216, y 360. At 72 points per
        // inch that is 3 to 5 inches across. Because the origin is the bottom left of an 11-inch
        // page, y 360 to 504 means 5 to 7 inches up, which is 4 to 6 inches down.
        string content = "1 0 0 rg 216 360 144 144 re f";
        string[] objects = { "<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Contents 4 0 R >>", $"<< /Length {content.Length} >>\nstream\n{content}\nendstream" };
        var pdf = new System.Text.StringBuilder("%PDF-1.4\n");
        var offsets = new int[objects.Length];
        // The offsets are taken before each object is appended. With ASCII output, the character
        // count equals the byte offset that the xref table needs.
        for (int i = 0; i < objects.Length; i++) { offsets[i] = pdf.Length; pdf.Append($"{i + 1} 0 obj\n{objects[i]}\nendobj\n"); }
        int xref = pdf.Length;
        // The table has one more entry than there are objects, because entry 0 is the free-list
        // head.
        pdf.Append($"xref\n0 {objects.Length + 1}\n0000000000 65535 f \n");
        // Each entry is a 10-digit offset, generation 00000 and "n", filling the fixed 20-byte
        // line the format expects.
        foreach (int offset in offsets) pdf.Append($"{offset:D10} 00000 n \n");
        pdf.Append($"trailer\n<< /Size {objects.Length + 1} /Root 1 0 R >>\nstartxref\n{xref}\n%%EOF\n");
        return System.Text.Encoding.ASCII.GetBytes(pdf.ToString());
    }

    [Fact]
    public void AnImageAndAPdfArePrintedAtTheirSize()
    {
        var printer = new DefaultPrinter(Path.GetTempPath() + "/");
        // 192×96 pixels at the 96 dpi set below is 2 by 1 inches.
        using (var bmp = new Bitmap(192, 96))
        using (var ms = new MemoryStream())
        {
            using (var g = Graphics.FromImage(bmp)) g.Clear(Color.Blue);
            bmp.SetResolution(96, 96);
            bmp.Save(ms, ImageFormat.Png);
            int before = Jobs();
            printer.print(ms.ToArray(), DefaultPrinter.DocumentType.PNG, -1);
            WaitForJob(before);
        }
        // 2 by 1 inches at the page's top left corner.
        using (var page = PrintedPage())
        {
            // At 20 dpi, (30, 15) lies 1.5 in across and 0.75 in down, inside the 2×1 inch image.
            // (50, 30) lies at 2.5 in and 1.5 in, outside it.
            Near(Color.Blue, page.GetPixel(30, 15));
            Near(Color.White, page.GetPixel(50, 30));
        }
        int count = Jobs();
        printer.print(SquarePdf(), DefaultPrinter.DocumentType.PDF, -1);
        WaitForJob(count);
        using (var page = PrintedPage())
        {
            // (80, 100) is 4 in across and 5 in down, inside the square. (40, 60) is 2 in and 3
            // in, outside it.
            Near(Color.Red, page.GetPixel(80, 100));
            Near(Color.White, page.GetPixel(40, 60));
        }
        // A text document prints its text, not the page before it.
        count = Jobs();
        printer.print(System.Text.Encoding.ASCII.GetBytes(new string('W', 60)), DefaultPrinter.DocumentType.TXT, -1);
        WaitForJob(count);
        using (var page = PrintedPage())
        {
            // The spot that was red on the previous page must now be white.
            Near(Color.White, page.GetPixel(80, 100));
            // For each column this takes the darkest pixel in the top 60 rows, the top 3 inches.
            // At least one column must fall below brightness 0.5, meaning some text was printed.
            Assert.Contains(Enumerable.Range(0, page.Width).Select(x => Enumerable.Range(0, 60).Min(y => page.GetPixel(x, y).GetBrightness())), b => b < 0.5);
        }
    }
}
