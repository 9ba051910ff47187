// Stand-in for the signature pad's COM interop libraries eSign3 (esCaptureClass) and EPADINKCTRLLib
// (PadClass and the interfaces of its ActiveX control), a device. A pad is a folder
// $BIOMETRIZE_DEVICES/epad/<model> <serial>/ (the first one is the connected device, of that
// model) holding pad.txt: "point x y" lines are the signature drawn, "button OK|Cancel|Clear" the
// button the signer presses, and "answer <event>" (Yes, No, Accept, Decline, ...) the answer to a
// consent screen. The signature image is drawn from the points, encoded by SixLabors.ImageSharp.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using SixLabors.ImageSharp;
using SixLabors.ImageSharp.Formats;
using SixLabors.ImageSharp.Formats.Bmp;
using SixLabors.ImageSharp.Formats.Gif;
using SixLabors.ImageSharp.Formats.Jpeg;
using SixLabors.ImageSharp.PixelFormats;

namespace eSign3
{
    public enum ButtonPressed { ButtonPressedOK = 1, ButtonPressedCancel = 2, ButtonPressedClear = 3 }

    [Flags]
    public enum ButtonStyle { ButtonStyleOK = 1, ButtonStyleCancel = 2, ButtonStyleClear = 4 }

    internal static class Pads
    {
        public static string[] Folders()
        {
            string root = Path.Combine(Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES") ?? "", "epad");
            return Directory.Exists(root) ? Directory.GetDirectories(root).OrderBy(d => d, StringComparer.Ordinal).ToArray() : new string[0];
        }

        // The connected pad's lines of the given kind, each split in words after the kind.
        public static IEnumerable<string[]> Lines(string kind)
        {
            string folder = Folders().FirstOrDefault() ?? throw new COMException("No signature pad is connected.");
            string file = Path.Combine(folder, "pad.txt");
            if (!File.Exists(file)) return Enumerable.Empty<string[]>();
            return File.ReadAllLines(file).Select(l => l.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries))
                .Where(w => w.Length > 1 && w[0] == kind).Select(w => w.Skip(1).ToArray()).ToList();
        }
    }

    public class esCaptureClass
    {
        private List<(int x, int y)> points = new List<(int, int)>();

        public string SignDlgCaption { get; set; }

        public string ConnectedDevice
        {
            get
            {
                string folder = Pads.Folders().FirstOrDefault();
                return folder == null ? null : Path.GetFileName(folder).Split(' ')[0];
            }
        }

        public Array GetDevices() { return Pads.Folders().Select(Path.GetFileName).ToArray(); }

        public void ClearSign() { points.Clear(); }

        public void SetSignAppearanceOptions(int penWidth, int penColor, int backColor, int borderColor, int option1, int option2, int option3) { }

        // The signer draws the pad's points and presses its button.
        public ButtonPressed StartSign(ButtonStyle buttons, int mode)
        {
            points = Pads.Lines("point").Select(w => (int.Parse(w[0]), int.Parse(w[1]))).ToList();
            string button = Pads.Lines("button").Select(w => w[0]).LastOrDefault();
            return button == "OK" ? ButtonPressed.ButtonPressedOK : button == "Clear" ? ButtonPressed.ButtonPressedClear : ButtonPressed.ButtonPressedCancel;
        }

        // The signature as an image of the size given: 0 BMP, 1 JPEG (of the quality given), 2 GIF;
        // transparency 1 leaves the background transparent where the format allows it.
        public Array GetImageBytes(int width, int height, int imageType, int quality, int transparency)
        {
            width = width > 0 ? width : 300;
            height = height > 0 ? height : 150;
            var background = transparency != 0 ? new Rgba32(255, 255, 255, 0) : new Rgba32(255, 255, 255, 255);
            using (var image = new Image<Rgba32>(width, height, background))
            {
                if (points.Count > 0)
                {
                    int minX = points.Min(p => p.x), minY = points.Min(p => p.y);
                    float scale = Math.Min((width - 1f) / Math.Max(1, points.Max(p => p.x) - minX), (height - 1f) / Math.Max(1, points.Max(p => p.y) - minY));
                    for (int i = 0; i < points.Count; i++)
                    {
                        var (ax, ay) = points[Math.Max(0, i - 1)];
                        var (bx, by) = points[i];
                        for (float t = 0; t <= 1; t += 0.05f)
                        {
                            int x = (int)(((ax + (bx - ax) * t) - minX) * scale), y = (int)(((ay + (by - ay) * t) - minY) * scale);
                            image[Math.Min(width - 1, x), Math.Min(height - 1, y)] = new Rgba32(0, 0, 0, 255);
                        }
                    }
                }
                IImageEncoder encoder = imageType == 0 ? new BmpEncoder() : imageType == 1 ? new JpegEncoder { Quality = Math.Max(1, quality) } : (IImageEncoder)new GifEncoder();
                using (var stream = new MemoryStream())
                {
                    image.Save(stream, encoder);
                    return stream.ToArray();
                }
            }
        }

        public void CloseConnection() { }
    }
}

namespace EPADINKCTRLLib
{
    public enum State { LightOFF = 0, LightON = 1 }
    public enum ScreenType { SignatureDisplay = 1 }
    public enum ButtonType { ButtonOK = 1, ButtonYesNo = 2 }
    public enum _TextAlignment { Top = 0, Center = 1 }
    public enum FontNameS { Arial = 0, Courier = 1, MicrosoftSansSerif = 2, Tahoma = 3, TimesNewRoman = 4, Verdana = 5 }
    public enum FontSize { Small = 0, Medium = 1, Large = 2 }

    public delegate void _IPadEvents_OnHandleDataEventHandler(int x, int y, int screenID, int eventID);

    public interface IPad
    {
        State Light { get; set; }
        short PenWidth { get; set; }
        _TextAlignment TextAlignment { get; set; }
        FontNameS FontName { get; set; }
        int ShowCloseButton { get; set; }
        int OpenConnection();
        void CloseConnection();
        void SetBitmap(string bstrPath, int layer, int screenID);
        void SetInkRgn(int leftX, int topY, int rightX, int bottomY);
        void Clear(int layer, int color);
        void SetEventRect(int leftX, int topY, int rightX, int bottomY, int eventID);
        void GetImage(string bstrPath, int width, int height);
        void ClearEventRects();
        int CreateScreen(ScreenType stype, ButtonType btype, string disptext, FontSize fsize, int screenID);
    }

    public interface _IPadEvents
    {
        void OnHandleData(int x, int y, int screenID, int eventID);
        void OnPenMove(int x, int y, int pressure, int fTouch, int fTap, int buttonState, int dwTimeStamp);
    }

    public class PadClass : IPad
    {
        // The pad's button events, in the order of the pad's event ids (1 OK ... 9 Decline).
        private static readonly string[] Events = { "", "OK", "Cancel", "Clear", "Yes", "No", "Prev", "Next", "Accept", "Decline" };

        public event _IPadEvents_OnHandleDataEventHandler OnHandleData;

        public State Light { get; set; }
        public short PenWidth { get; set; }
        public _TextAlignment TextAlignment { get; set; }
        public FontNameS FontName { get; set; }
        public int ShowCloseButton { get; set; }
        public string ScreenText { get; private set; }

        public int OpenConnection()
        {
            if (eSign3.Pads.Folders().Length == 0) throw new COMException("No signature pad is connected.");
            return 1;
        }

        public void CloseConnection() { }
        public void SetBitmap(string bstrPath, int layer, int screenID) { }
        public void SetInkRgn(int leftX, int topY, int rightX, int bottomY) { }
        public void Clear(int layer, int color) { ScreenText = null; }
        public void SetEventRect(int leftX, int topY, int rightX, int bottomY, int eventID) { }
        public void GetImage(string bstrPath, int width, int height) { }
        public void ClearEventRects() { }

        // Shows the screen; the pad user's answer, if the pad has one, arrives as an event.
        public int CreateScreen(ScreenType stype, ButtonType btype, string disptext, FontSize fsize, int screenID)
        {
            ScreenText = disptext;
            string answer = eSign3.Pads.Lines("answer").Select(w => w[0]).LastOrDefault();
            int eventId = Array.IndexOf(Events, answer);
            if (eventId > 0)
                new Thread(() => { Thread.Sleep(200); OnHandleData?.Invoke(0, 0, screenID, eventId); }) { IsBackground = true }.Start();
            return 1;
        }
    }
}
