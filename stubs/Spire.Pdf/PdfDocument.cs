// Stand-in for Spire.Pdf's PdfDocument, as far as 030 renders a page: it hands the rendering on to
// poppler's pdftoppm (Debian package poppler-utils), which must be on the PATH.
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using Spire.Pdf.Graphics;

namespace Spire.Pdf.Graphics
{
    public enum PdfImageType { Bitmap, Metafile }
}

namespace Spire.Pdf
{
    public class PdfDocument
    {
        private string file;

        public void LoadFromFile(string fileName)
        {
            if (!File.Exists(fileName)) throw new FileNotFoundException("PDF file not found", fileName);
            file = Path.GetFullPath(fileName);
        }

        // Renders the page (counted from 0) at the given resolution as a bitmap.
        public Image SaveAsImage(int pageIndex, PdfImageType type, int dpiX, int dpiY)
        {
            if (file == null) throw new InvalidOperationException("No document loaded.");
            string output = Path.Combine(Path.GetTempPath(), "pdfpage" + Guid.NewGuid().ToString("N"));
            var start = new ProcessStartInfo("pdftoppm", string.Format("-f {0} -l {0} -rx {1} -ry {2} -png -singlefile \"{3}\" \"{4}\"", pageIndex + 1, dpiX, dpiY, file, output))
            {
                UseShellExecute = false,
                RedirectStandardError = true,
            };
            using (Process pdftoppm = Process.Start(start))
            {
                string error = pdftoppm.StandardError.ReadToEnd();
                pdftoppm.WaitForExit();
                if (pdftoppm.ExitCode != 0) throw new InvalidDataException("The PDF page could not be rendered: " + error.Trim());
            }
            byte[] png = File.ReadAllBytes(output + ".png");
            File.Delete(output + ".png");
            var page = new Bitmap(new MemoryStream(png));
            page.SetResolution(dpiX, dpiY);
            return page;
        }
    }
}
