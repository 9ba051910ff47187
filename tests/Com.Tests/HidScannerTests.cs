/*
 * Tests HidScanner against a reader folder hidscanner/H1 under DevicesFolder's Root. A finger.bmp
 * in that folder is the finger on the sensor, and its size is the sensor size. Capture turns the
 * callback-based CaptureSingle into a blocking call. The tests check counting and sizes, raw and
 * BMP captures, template extraction from the captured and transferred buffers, timeout and stop,
 * and HidCommand answering directly or through a responder.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Com.Torvinix;
using Com.Torvinix.Hid;
using Xunit;

public class HidScannerTests : DevicesFolder
{
    /// <summary>
    /// Returns the values handed to the callback, after checking that CaptureSingle itself returned
    /// 111.
    /// </summary>
    private static (int result, byte[] image, int width, int height) Capture(HidScanner scanner)
    {
        var done = new ManualResetEvent(false);
        (int, byte[], int, int) got = default;
        // The callback may run on another thread. Set followed by WaitOne makes its write to got
        // visible before it is returned.
        Assert.Equal(111, scanner.CaptureSingle((r, i, w, h) => { got = (r, i, w, h); done.Set(); }));
        Assert.True(done.WaitOne(10000));
        return got;
    }

    [Fact]
    public void TheSensorIsCountedAndSized()
    {
        using (var scanner = new HidScanner())
        {
            // The scanner is built before the reader folder exists, yet later calls see it, so
            // devices are looked up at each call.
            Assert.Equal(0, scanner.GetDeviceCount());
            Finger(Path.Combine(Reader("hidscanner", "H1"), "finger.bmp"), 1, 120, 160);
            Assert.Equal(1, scanner.GetDeviceCount());
            // Width and height come from the 120×160 finger image.
            Assert.Equal(120, scanner.GetWidth());
            Assert.Equal(160, scanner.GetHeight());
            Assert.Equal(1, scanner.GetDeviceType());
        }
    }

    [Fact]
    public void CaptureSingle_DeliversTheImage_RawOrBmp_AndItsTemplateIsExtracted()
    {
        Finger(Path.Combine(Reader("hidscanner", "H1"), "finger.bmp"), 2, 100, 80);
        using (var scanner = new HidScanner())
        {
            // Before any capture there is nothing to extract from.
            Assert.Equal((int)Error.CTRL_ERR_NO_FINGER_FOUND, scanner.ExtractFromCapturedImage());
            var raw = Capture(scanner);
            Assert.Equal((int)Error.CTRL_SUCCESS, raw.result);
            // 100×80 pixels give 8000 bytes, one byte per pixel.
            Assert.Equal((100, 80, 8000), (raw.width, raw.height, raw.image.Length));
            Assert.Equal((int)Error.CTRL_SUCCESS, scanner.ExtractFromCapturedImage());
            // The transferred-image buffer is separate from the captured one and is still empty.
            Assert.Equal((int)Error.CTRL_ERR_NO_FINGER_FOUND, scanner.ExtractFromTransferredImage());
            // ClearBuffer(true, false) empties the captured buffer, so extraction fails again.
            Assert.Equal((int)Error.CTRL_SUCCESS, scanner.ClearBuffer(true, false));
            Assert.Equal((int)Error.CTRL_ERR_NO_FINGER_FOUND, scanner.ExtractFromCapturedImage());

            // Format 1 yields BMP data starting with "BM". Format 7 is rejected.
            Assert.Equal((int)Error.CTRL_SUCCESS, scanner.SetImageFormat(1));
            Assert.Equal("BM", System.Text.Encoding.ASCII.GetString(Capture(scanner).image, 0, 2));
            Assert.Equal((int)Error.CTRL_ERR_INVALID_PARAM, scanner.SetImageFormat(7));
        }
    }

    [Fact]
    public void WithoutAFinger_TheCaptureTimesOutOrIsStopped_AndResetRestoresTheTimeout()
    {
        // The reader exists, but no finger image is ever placed in it.
        Reader("hidscanner", "H1");
        using (var scanner = new HidScanner())
        {
            Assert.Equal((int)Error.CTRL_SUCCESS, scanner.SetCaptureTimeout(300));
            Assert.Equal((int)Error.CTRL_ERR_CAPTURE_TIMEOUT, Capture(scanner).result);

            // After the reset, the capture is still running after 800 ms, so the restored timeout
            // is longer than that.
            Assert.Equal((int)Error.CTRL_SUCCESS, scanner.ResetParameters());
            var done = new ManualResetEvent(false);
            int result = 0;
            scanner.CaptureSingle((r, i, w, h) => { result = r; done.Set(); });
            Thread.Sleep(800);
            Assert.False(done.WaitOne(0));
            // StopCapture ends the pending capture. Its callback must come within 2 s and report
            // CTRL_ERR_CAPTURE_ABORTED.
            Assert.Equal((int)Error.CTRL_SUCCESS, scanner.StopCapture());
            Assert.True(done.WaitOne(2000));
            Assert.Equal((int)Error.CTRL_ERR_CAPTURE_ABORTED, result);

            // The array evaluates each setter in order, and every one must return success.
            foreach (int set in new[] { scanner.SetLFDLevel(2), scanner.SetCaptureSensitivity(5), scanner.SetExternalTrigger(true),
                scanner.SetTemplateFormat(0x2001), scanner.SetTemplateSize(512), scanner.SetSecurityLevel(4), scanner.SetAutoRotate(true),
                scanner.SetSleepMode(1), scanner.ResetDevice() })
                Assert.Equal((int)Error.CTRL_SUCCESS, set);
        }
    }

    [Fact]
    public void HidCommand_AnswersDirectlyOrThroughTheResponder()
    {
        Finger(Path.Combine(Reader("hidscanner", "H1"), "finger.bmp"), 3, 64, 48);
        // Not in a using block, because the test disposes it twice itself at the end.
        var scanner = new HidScanner();
        // With no responder, the answer comes back at once through the out arrays.
        Assert.Equal((int)Error.CTRL_SUCCESS, scanner.HidCommand(PacketType.PAC_GET, Cmd.VAT_DEV_INFO, Sub.SUB_NA, null, null, out byte[] info, out byte[] echo));
        // The first four bytes of info hold the width 64.
        Assert.Equal(64, BitConverter.ToInt32(info, 0));
        // The echo's first byte is the request type with the PAC_ECHO flag added.
        Assert.Equal((byte)((int)PacketType.PAC_GET | (int)PacketType.PAC_ECHO), echo[0]);
        Assert.Equal((int)Error.CTRL_ERR_UNSUPPORT_CMD, scanner.HidCommand(PacketType.PAC_CMD, Cmd.CMT_ENROLL, Sub.SUB_NA, null, null, out _, out _));
        // Two sub-function codes: the first is the low byte, the second the high byte.
        scanner.HidCommand(PacketType.PAC_GET, Cmd.VAT_DEV_INFO, 2, 1, null, null, out _, out echo);
        // From index 2 on, the echo holds exactly the two sub-codes: low byte 2, then high byte 1.
        Assert.Equal(new byte[] { 2, 1 }, echo.Skip(2).ToArray());
        // Two commands in a row each reach their own responder.
        var first = new ManualResetEvent(false);
        var second = new ManualResetEvent(false);
        Error firstAnswer = Error.CTRL_ERR_UNKNOWN, secondAnswer = Error.CTRL_ERR_UNKNOWN;
        // Both commands are issued back to back, each with its own responder. Each must receive
        // its own answer, not the other's.
        scanner.HidCommand(PacketType.PAC_GET, Cmd.VAT_DEV_INFO, Sub.SUB_NA, null, null, out _, out _, (e, d) => { firstAnswer = e; first.Set(); });
        scanner.HidCommand(PacketType.PAC_CMD, Cmd.CMT_ENROLL, Sub.SUB_NA, null, null, out _, out _, (e, d) => { secondAnswer = e; second.Set(); });
        // Because of &&, if the first wait times out the second is never waited on.
        Assert.True(first.WaitOne(5000) && second.WaitOne(5000));
        Assert.Equal((Error.CTRL_SUCCESS, Error.CTRL_ERR_UNSUPPORT_CMD), (firstAnswer, secondAnswer));

        var done = new ManualResetEvent(false);
        Error answer = Error.CTRL_ERR_UNKNOWN;
        byte[] data = null;
        // A capture command through HidCommand also returns 111 at once, and the image arrives in
        // the responder.
        Assert.Equal(111, scanner.HidCommand(PacketType.PAC_CMD, Cmd.CMT_CAPTURE, Sub.CCT_SINGLE, null, null, out _, out _, (e, d) => { answer = e; data = d; done.Set(); }));
        Assert.True(done.WaitOne(5000));
        Assert.Equal(Error.CTRL_SUCCESS, answer);
        // 64×48 gives 3072 raw bytes.
        Assert.Equal(64 * 48, data.Length);
        // Disposing twice must not throw, and afterwards GetWidth gives -1.
        scanner.Dispose();
        scanner.Dispose();
        Assert.Equal(-1, scanner.GetWidth());
    }
}
