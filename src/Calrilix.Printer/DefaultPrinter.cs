/*
 * Prints a byte array on an installed Windows printer as one page, drawing it as an image or as
 * text according to its document type. print looks the device up through GetPrinter, which
 * rebuilds the installed-printer list on each call. It then loads the bytes as a bitmap, or
 * renders a PDF's first page to a bitmap through files in the render folder, starts the job and
 * blocks on a static event. The page handler draws the shared image field, or the copied bytes as
 * text, then sets that event, which every instance shares.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.Threading;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using Spire.Pdf;
using Spire.Pdf.Graphics;

namespace Calrilix.Printer
{
    public class DefaultPrinter
    {
        private System.Drawing.Printing.PrintDocument defaultPrinter;
        /// <summary>
        /// A copy of the last document passed to print; the page handler reads it as text when no
        /// image is loaded.
        /// </summary>
        private byte[] printedDocument;  
        private Bitmap image = null;
        private string PDFRenderPath = "";
        private static ManualResetEvent rst = new ManualResetEvent(false);

        public enum DocumentType
        {
            BMP,
            JPG,
            PNG,
            TXT,
            PDF
        }

        public DefaultPrinter(string pdfRenderPath)
        { 
            PDFRenderPath = pdfRenderPath;
        }

        public List<PrinterDevice> GetPrintersConncetd()
        {
            List<PrinterDevice> _printers = new List<PrinterDevice>();

            PrinterSettings.StringCollection installedPrinters = PrinterSettings.InstalledPrinters;
            // Each id is the printer's index in the InstalledPrinters order, so an id stays
            // meaningful only while the installed set is unchanged; GetPrinter rebuilds this list
            // to match.
            for (int i = 0; i < installedPrinters.Count; ++i)
            {
                // A separate PrinterSettings per name is needed so IsDefaultPrinter answers for
                // that printer.
                PrinterSettings printersetting = new PrinterSettings();
                printersetting.PrinterName = installedPrinters[i];
                _printers.Add(new PrinterDevice() { Id_printer = i, Name_printer = installedPrinters[i], IsDefault = printersetting.IsDefaultPrinter });   
            }
            return _printers;
        }

        public PrinterDevice GetPrinter(int id_device)
        {
            PrinterDevice _printer = null;
            List<PrinterDevice> _printers = GetPrintersConncetd();
     
            if (_printers.Count > 0)
            {
                // An id of -1 picks the printer flagged as default; any other id is matched by
                // index. With no match the result is null: for example, id 5 with three printers
                // installed.
                if(id_device != -1)
                    _printer = _printers.Find(fi => fi.Id_printer == id_device);
                else
                    _printer = _printers.Find(fi => fi.IsDefault == true);
            }

            return _printer;
        }


        public void print(byte[] document, DocumentType documment_type, int id_printer)
        {
            PrinterDevice printer = GetPrinter(id_printer);
            // The event is reset before the job starts, so the wait below blocks until this job's
            // page handler sets it.
            rst.Reset();
            
            // The copy is made before the printer check, so it is replaced even when the call then
            // throws.
            printedDocument = new byte[document.Length];
            document.CopyTo(printedDocument, 0);

            if (printer != null)
            {
                defaultPrinter = new System.Drawing.Printing.PrintDocument();
                defaultPrinter.PrinterSettings.PrinterName = printer.Name_printer;
                defaultPrinter.PrinterSettings.PrintToFile = false;
                defaultPrinter.PrinterSettings.PrintRange = PrintRange.AllPages;
                defaultPrinter.PrinterSettings.FromPage = 1;
                defaultPrinter.PrinterSettings.ToPage = 1;


                // The handler never sets HasMorePages, so each job prints a single page.
                defaultPrinter.PrintPage += new System.Drawing.Printing.PrintPageEventHandler(defaultPrinter_event);

                // The previous call's image is released; TXT loads none, so its text is drawn.
                if (image != null) image.Dispose();
                image = null;
                switch (documment_type)
                {
                    case DocumentType.BMP:
                    case DocumentType.JPG:
                    case DocumentType.PNG:

                        // The whole document is decoded as a single image for BMP, JPG and PNG
                        // alike; the type only chooses this path. The bitmap keeps its stream.
                        image = new Bitmap(new MemoryStream(document));
                        break;
                    case DocumentType.PDF:
                        image = (Bitmap)pdftoImage(document);
                        // Paths are joined by plain concatenation, so PDFRenderPath needs its
                        // trailing separator: "C:\out\" gives "C:\out\test.bmp".
                        image.Save(PDFRenderPath + "test.bmp", ImageFormat.Bmp);
                        break;
                }

                defaultPrinter.Print();
                rst.WaitOne();
            }
            else
            {
                throw new IOException("Printer device not found");
            }
        }

        /// <summary>
        /// Writes the PDF bytes to sticker.pdf in the render folder and loads that file with
        /// Spire.Pdf. It returns page index 0 rendered at 500 by 500 dpi, so a 4 by 6 inch page
        /// comes back as 2000 by 3000 pixels.
        /// </summary>
        private System.Drawing.Image pdftoImage(byte[] docummentdata)
        {
             if (File.Exists(PDFRenderPath + "sticker.pdf"))
            {
                File.Delete(PDFRenderPath + "sticker.pdf");
            }

            if (File.Exists(PDFRenderPath + "sticker.bmp"))
            {
                File.Delete(PDFRenderPath + "sticker.bmp");
            }
       
            File.WriteAllBytes(PDFRenderPath + "sticker.pdf", docummentdata);

            PdfDocument pdf = new PdfDocument();
            pdf.LoadFromFile(PDFRenderPath + "sticker.pdf");
            return pdf.SaveAsImage(0, PdfImageType.Bitmap, 500, 500);
        }

        private void defaultPrinter_event(object sender, PrintPageEventArgs e)
        {
            // The image is set for the image and PDF types and stays null for TXT. Worked example:
            // a 600 by 300 pixel image at 96 dpi is drawn 625 by 312.5 hundredths of an inch.
            if (image != null)
            {
                // At its size in inches (the page's units are hundredths of an inch), as Windows draws it.
                e.Graphics.DrawImage(image, 0, 0, image.Width * 100f / image.HorizontalResolution, image.Height * 100f / image.VerticalResolution);
            }
            else
            {
                // A TXT document: its text within the page's margins.
                e.Graphics.DrawString(System.Text.Encoding.Default.GetString(printedDocument), SystemFonts.DefaultFont, Brushes.Black, e.MarginBounds);
            }
            // Set once the page is drawn, so the caller waits for exactly one page and is then
            // released.
            rst.Set();
        }
    }

    /// <summary>
    /// Holds one entry of the installed-printer list: its index, its name and whether it is the
    /// default printer.
    /// </summary>
    public class PrinterDevice
    {
        public PrinterDevice()
        {
        }

        int id_printer;
        public int Id_printer
        {
            get { return id_printer; }
            set
            {
                id_printer = value;
            }
        }

        string name_printer;
        public string Name_printer
        {
            get { return name_printer; }
            set
            {
                name_printer = value;
            }
        }
        bool isDefault;
        public bool IsDefault
        {
            get { return isDefault; }
            set
            {
                isDefault = value;
            }
        }
    }
}
