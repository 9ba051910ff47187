/*
 * Drives the service end to end through the host process and asserts on its JSON answers. xUnit
 * creates one Service for the ServiceTests class and passes it to each test. The devices folder
 * and the reader folders the tests make or delete are therefore shared, and each test sets up the
 * files its reader needs before asking. Only sends a request and insists on exactly one answer
 * object, and the helpers pull fields out of the untyped dictionaries. Where a request must wait
 * for a finger, FingerLater is started before it and joined after. ResetTests starts a host of its
 * own, as its request ends the service.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

// The service's requests through a running host (Service), with stand-in devices in its folder.
public class ServiceTests : IClassFixture<Service>
{
    /// <summary>
    /// These are the numeric values sent as the Method parameter; the next line's are those sent as
    /// Device.
    /// </summary>
    private const int Enroll = 1, Verify = 2, Capture = 3, Check = 4, Resolutions = 5;
    private const int Iris = 1, Finger = 2, Barcode = 3, Camera = 4, FileDevice = 5, Voice = 6, Scanner = 7, Printer = 8, Signer = 9;
    private readonly Service service;

    public ServiceTests(Service service) { this.service = service; }

    // Mono's JavaScriptSerializer gives the arrays inside an answer as ArrayList.
    private static object[] Arr(object list) => ((System.Collections.IEnumerable)list).Cast<object>().ToArray();
    /// <summary>
    /// Returns the Errors array of an answer as strings; an answer without that key throws.
    /// </summary>
    private static string[] Errors(Dictionary<string, object> answer) => Arr(answer["Errors"]).Cast<string>().ToArray();
    /// <summary>
    /// Decodes the base64 ImageDedo field of the first entry of ImageFingerbs64 to the image bytes.
    /// </summary>
    private static byte[] FirstFinger(Dictionary<string, object> answer) =>
        Convert.FromBase64String((string)((Dictionary<string, object>)Arr(answer["ImageFingerbs64"])[0])["ImageDedo"]);

    /// <summary>
    /// Assert.Single fails the test unless the answer array has exactly one object, and returns
    /// that object.
    /// </summary>
    private Dictionary<string, object> Only(int method, int device, int usedev, params (string, string)[] values) =>
        Assert.Single(service.Ask(method, device, usedev, values));

    [Fact]
    public void Errors_AreAnsweredForNoOrBadParameters()
    {
        // An empty query is answered with an error text rather than a JSON array.
        Assert.Contains("no hay parametros", service.Get(""));
        // A non-numeric Method replaces the default and gives the format error.
        Assert.Equal(new[] { "Parametos invalidos, El valor de los parametros es invalido porcessor formta exception" },
            Errors(Only(Capture, Finger, 0, ("Method", "three"))));
        // The key is sent unescaped, which adds a stray x parameter that the service refuses.
        Assert.Equal(new[] { "Parametros inválidos" }, Errors(Assert.Single(service.Ask(Capture, Finger, 0, ("Ruta&x", "")))));
    }

    [Fact]
    public void ErrorsOfTheFingerIrisAndBarcodeActions_AreAnswered()
    {
        // These are raw queries without the defaults Ask adds, so TimeOut and other parameters are
        // missing.
        const string common = "RESOLUTION=0&Ruta=&Wait=1&wait_with_code=1&JSONFORMAT=1";
        string missing = "Parametos invalidos, no se encontro uno o más parametros de entrada", invalid = "Parametos invalidos, El valor de los parametros es invalido";
        Assert.Contains(missing, service.Get("Method=3&Device=2&usedev=0&" + common));
        Assert.Contains(missing, service.Get("Method=3&Device=3&usedev=0&" + common));
        // usedev=x is present but not a number, which gives the invalid-value message instead of
        // the missing one.
        Assert.Contains(invalid, service.Get("Method=3&Device=2&usedev=x&TimeOut=1&" + common));
        Assert.Contains(missing, service.Get("Method=1&Device=1&usedev=0&" + common));
        // Without waiting for every device, a device or reader that matches none is still answered.
        Assert.Equal("[]", service.Get("Method=3&Device=99&usedev=0&RESOLUTION=0&Ruta=&Wait=0&wait_with_code=0&JSONFORMAT=1"));
        // Reader index 9 with Wait=0 also gets an empty array.
        Assert.Equal("[]", service.Get("Method=3&Device=2&usedev=9&TimeOut=1&RESOLUTION=0&Ruta=&Wait=0&wait_with_code=0&JSONFORMAT=1"));
    }

    [Fact]
    public void ACheckDuringACapture_WaitsItsTurn_AndBothAreAnswered()
    {
        // The sensor image is removed so the capture starts with no finger and keeps waiting until
        // one appears about three seconds later.
        string sensor = Path.Combine(service.Reader("secugen", "SG-1"), "finger.bmp");
        File.Delete(sensor);
        var later = DevicesFolder.FingerLater(sensor, 6, 3000);
        var capture = Task.Run(() => Only(Capture, Finger, 4, ("EXTRACTTEMPLATE", "1"), ("TEMPLATELIB", "2")));
        // A second after starting, the capture is still waiting, so the check arrives during it.
        Thread.Sleep(1000);
        var check = Only(Check, Barcode, 0);
        Assert.True(capture.Wait(60000));
        later.Join();
        Assert.True((bool)capture.Result["Result"], string.Join(";", Errors(capture.Result)));
        // The barcode check is false because the configured serial port does not exist.
        Assert.False((bool)check["State"]);
    }

    // The user's certificate for the port is not the test's (start.sh serves the user's).
    [Fact]
    public void TheUsersServiceCertificate_IsLeftAlone()
    {
        // HOME was redirected for the service, so its certificate must not land in the user's own
        // folder.
        string users = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".config", ".mono", "httplistener");
        Assert.False(File.Exists(Path.Combine(users, service.Port + ".cer")));
    }

    [Fact]
    public void TorvinixReader_EnrolsThenVerifiesTheSameFinger()
    {
        string sensor = Path.Combine(service.Reader("torvinix", "TV-1"), "finger.bmp");
        DevicesFolder.Finger(sensor, 1);
        var enrolled = Only(Enroll, Finger, 0);
        Assert.True((bool)enrolled["Result"], string.Join(";", Errors(enrolled)));
        // BM is the first two bytes of every BMP file.
        Assert.Equal("BM", Encoding.ASCII.GetString(FirstFinger(enrolled), 0, 2));
        string template = (string)enrolled["FingerTemplate"];

        // With the file gone, the verify waits until the same finger image returns after 1.5
        // seconds, and it must then match the enrolled template.
        File.Delete(sensor);
        var later = DevicesFolder.FingerLater(sensor, 1, 1500);
        var verified = Only(Verify, Finger, 0, ("FingerTemplate", template));
        later.Join();
        Assert.True((bool)verified["Result"], string.Join(";", Errors(verified)));
    }

    [Fact]
    public void TorvinixReader_CapturesWithAnMfTemplate_AndItsCheckTimesOutWithoutAFinger()
    {
        string sensor = Path.Combine(service.Reader("torvinix", "TV-1"), "finger.bmp");
        File.Delete(sensor);
        // With no image and TimeOut 1, the capture gives up with the timeout message as its first
        // error.
        var timedOut = Only(Capture, Finger, 0, ("TimeOut", "1"));
        Assert.Equal("Tiempo de espera agotado para capturar la Huella.", Errors(timedOut)[0]);

        var later = DevicesFolder.FingerLater(sensor, 2, 1500);
        var captured = Only(Capture, Finger, 0, ("EXTRACTTEMPLATE", "1"), ("TEMPLATELIB", "1"));
        later.Join();
        Assert.True((bool)captured["Result"], string.Join(";", Errors(captured)));
        // The decoded template must be longer than 8 bytes.
        Assert.True(Convert.FromBase64String((string)captured["FingerTemplate"]).Length > 8);
        // A flat image gives no MF template, and the capture says so.
        File.Delete(sensor);
        var flat = new Thread(() => { Thread.Sleep(1500); using (var bmp = new Bitmap(256, 320)) { using (var g = Graphics.FromImage(bmp)) g.Clear(Color.Gray); bmp.Save(sensor, ImageFormat.Bmp); } });
        flat.Start();
        var refused = Only(Capture, Finger, 0, ("EXTRACTTEMPLATE", "1"), ("TEMPLATELIB", "1"));
        flat.Join();
        Assert.False((bool)refused["Result"]);
        Assert.StartsWith("No se pudo obtener el template de la huella", Errors(refused)[0]);
        // The check still reports the reader, since its folder stays even though the image gave no
        // template.
        var check = Only(Check, Finger, 0);
        Assert.True((bool)check["State"]);
    }

    [Fact]
    public void FutronicReader_CapturesTheImage()
    {
        string sensor = Path.Combine(service.Reader("futronic", "FS80"), "finger.bmp");
        // The reader folder alone makes the check true, before any finger image exists.
        Assert.True((bool)Only(Check, Finger, 1)["State"]);
        DevicesFolder.Finger(sensor, 3);
        var captured = Only(Capture, Finger, 1);
        Assert.True((bool)captured["Result"], string.Join(";", Errors(captured)));
        Assert.Equal("BM", Encoding.ASCII.GetString(FirstFinger(captured), 0, 2));
    }

    [Fact]
    public void TorvinixReader_CheckSaysWhetherAReaderIsThereNow()
    {
        // Checks follow the folder as it is at each request, not as it was when the service
        // started.
        string readers = Path.Combine(service.Devices, "torvinix");
        if (Directory.Exists(readers)) Directory.Delete(readers, true);
        Assert.False((bool)Only(Check, Finger, 0)["State"]);
        service.Reader("torvinix", "TV-2");
        Assert.True((bool)Only(Check, Finger, 0)["State"]);
        Directory.Delete(readers, true);
        Assert.False((bool)Only(Check, Finger, 0)["State"]);
    }

    [Fact]
    public void FutronicReader_WithNoReader_SaysSo()
    {
        // Another test may have left a futronic reader, so it is removed first.
        if (Directory.Exists(Path.Combine(service.Devices, "futronic"))) Directory.Delete(Path.Combine(service.Devices, "futronic"), true);
        Assert.False((bool)Only(Check, Finger, 1)["State"]);
        Assert.Equal(new[] { "No se encontró ningun dispositivo de captura de huella Conectado" }, Errors(Only(Capture, Finger, 1)));
    }

    [Fact]
    public void FourFingerScanner_CapturesASlap()
    {
        string dir = service.Reader("cg4", "CS500e-1");
        // This is a binary PGM: header P5, 8 by 4 pixels, maximum 255, then 32 bytes 0, 8, 16 …
        // 248, one ramp running through all four rows.
        File.WriteAllBytes(Path.Combine(dir, "right.pgm"), Encoding.ASCII.GetBytes("P5\n8 4\n255\n").Concat(Enumerable.Range(0, 32).Select(i => (byte)(i * 8))).ToArray());
        Assert.True((bool)Only(Check, Finger, 3)["State"]);
        Assert.True((bool)Only(Capture, Finger, 3, ("IMAGETYPE", "0"))["Result"]);
    }

    [Fact]
    public void SecugenReader_CapturesImageAndTemplate()
    {
        // The test puts finger 4 in the secugen folder and asks for a template with TEMPLATELIB 2;
        // the answer must carry a non-empty one.
        DevicesFolder.Finger(Path.Combine(service.Reader("secugen", "SG-1"), "finger.bmp"), 4);
        var captured = Only(Capture, Finger, 4, ("EXTRACTTEMPLATE", "1"), ("TEMPLATELIB", "2"));
        Assert.True((bool)captured["Result"], string.Join(";", Errors(captured)));
        Assert.Equal("BM", Encoding.ASCII.GetString(FirstFinger(captured), 0, 2));
        Assert.False(string.IsNullOrEmpty((string)captured["FingerTemplate"]));
    }

    [Fact]
    public void IrisCamera_EnrolsBothEyes_AndVerifiesThemAgainstATemplate()
    {
        // Each eye gets a different image, numbered 1 and 2.
        string dir = service.Reader("iris", "IRIS-1");
        DevicesFolder.Eye(Path.Combine(dir, "right.png"), 1);
        DevicesFolder.Eye(Path.Combine(dir, "left.png"), 2);
        Assert.True((bool)Only(Check, Iris, 0)["State"]);
        var enrolled = Only(Enroll, Iris, 0);
        Assert.True((bool)enrolled["Result"], string.Join(";", Errors(enrolled)));
        Assert.NotNull(enrolled["ImageRigthIrisbs64"]);
        Assert.NotNull(enrolled["ImageLeftIrisbs64"]);

        // The template is made by the camera library in this test process from the same images, so
        // verifying against it must succeed.
        byte[] template = IrisTemplate("IRIS-1");
        Assert.True((bool)Only(Verify, Iris, 0, ("IrisTemplate", Convert.ToBase64String(template)))["Result"]);
        // Replacing both images with eyes 3 and 4 makes the same template fail.
        DevicesFolder.Eye(Path.Combine(dir, "right.png"), 3);
        DevicesFolder.Eye(Path.Combine(dir, "left.png"), 4);
        Assert.False((bool)Only(Verify, Iris, 0, ("IrisTemplate", Convert.ToBase64String(template)))["Result"]);
    }

    // The template the camera makes of what it sees now.
    private byte[] IrisTemplate(string camera)
    {
        // The variable is set in this process so the camera library here reads the service's
        // devices folder, and it is restored afterwards.
        string old = Environment.GetEnvironmentVariable("BIOMETRIZE_DEVICES");
        Environment.SetEnvironmentVariable("BIOMETRIZE_DEVICES", service.Devices);
        var device = new Iddk2000DotNet.Iddk2000APIs();
        device.OpenDevice(camera);
        device.InitCamera(null, null);
        // The capture callback sets the event; WaitOne has no timeout, so the test waits as long
        // as the capture takes.
        var done = new ManualResetEvent(false);
        device.StartCapture(Iddk2000DotNet.IddkCaptureMode.IDDK_CM_NORMAL, 1, Iddk2000DotNet.IddkQualityMode.AUTO_MODE,
            Iddk2000DotNet.IddkCaptureOperationMode.COM_DEDUPLICATION, Iddk2000DotNet.IddkEyeSubtype.EYE_BOTH, true, (p, i, s, e) => done.Set(), null);
        done.WaitOne();
        var template = new Iddk2000DotNet.IddkDataBuffer();
        device.GetResultTemplate(template);
        device.CloseDevice();
        Environment.SetEnvironmentVariable("BIOMETRIZE_DEVICES", old);
        return template.Data;
    }

    [Fact]
    public void BarcodeReader_ReportsTheMissingReader()
    {
        // With /dev/ttyNONE configured, the reader is never found: the check is false and a
        // capture fails naming that port.
        Assert.False((bool)Only(Check, Barcode, 0)["State"]);
        var read = Only(Capture, Barcode, 0, ("TimeOut", "2"));
        Assert.False((bool)read["Result"]);
        Assert.Equal("No se pudo Encotrar el lector de codigo de barras conectado /dev/ttyNONE", Errors(read)[0]);
    }

    [Fact]
    public void Camera_IsListed_GivesItsResolutions_AndTakesAPhoto()
    {
        // A blank 400 x 300 frame is placed in the camera folder.
        using (var frame = new Bitmap(400, 300)) frame.Save(Path.Combine(service.Reader("camera", "Cam A"), "frame.png"), ImageFormat.Png);
        var list = Only(Check, Camera, 0);
        Assert.Equal("Cam A", ((Dictionary<string, object>)Arr(list["ListDev"])[0])["Nombre"]);
        var resolutions = Arr(Only(Resolutions, Camera, 0)["Resolutions"]).Cast<Dictionary<string, object>>().Select(r => r["Nombre"]);
        // The resolutions offered are the frame's size and its half, 200 x 150.
        Assert.Equal(new object[] { "400 x 300", "200 x 150" }, resolutions);
        // RESOLUTION 0, the first one listed, gives a photo of the full 400 x 300.
        var photo = Only(Capture, Camera, 0, ("RESOLUTION", "0"));
        Assert.True((bool)photo["Result"]);
        using (var image = Image.FromStream(new MemoryStream(Convert.FromBase64String((string)photo["ImageFacebs64"]))))
            Assert.Equal(new Size(400, 300), image.Size);
        Assert.NotNull(photo["ImageFacebs64Mini"]);
    }

    [Fact]
    public void FileRequests_AreRefusedOutsideTheFolder_AndTheirTemplateByTheLicence()
    {
        // The image goes into MasiveData, the folder that PathMasiveData names.
        DevicesFolder.Finger(Path.Combine(service.Home, "MasiveData", "finger.bmp"), 5);
        // A Ruta that climbs out of that folder is refused.
        Assert.Equal(new[] { "Ruta no valida" }, Errors(Only(Capture, FileDevice, 0, ("Ruta", "../Belralix.exe.config"), ("EXTRACTTEMPLATE", "1"))));
        // A path inside the folder gets past that check, but the template extraction still fails.
        Assert.Equal(new[] { "Error de extracción; Imágen no valida" }, Errors(Only(Capture, FileDevice, 0, ("Ruta", "finger.bmp"), ("EXTRACTTEMPLATE", "1"))));
    }

    [Fact]
    public void Microphone_IsListed_GivesItsRates_AndRecordsASample()
    {
        var list = Only(Check, Voice, 0);
        // The number comes back as an int, so it equals the Voice constant.
        Assert.Equal(Voice, list["Device"]);
        Assert.Equal("Mic A", ((Dictionary<string, object>)Arr(list["ListDev"])[0])["Nombre"]);
        // Asked again, the rates are the microphone's own, not added to the last answer's.
        for (int i = 0; i < 2; i++)
            Assert.Equal(new object[] { "8 kHz" }, Arr(Only(Resolutions, Voice, 0)["Resolutions"]).Cast<Dictionary<string, object>>().Select(r => r["Nombre"]));
        // The sample's base64 decodes to WAV bytes that start with RIFF.
        var sample = Only(Capture, Voice, 0, ("RESOLUTION", "0"));
        Assert.True((bool)sample["Result"]);
        Assert.Equal("RIFF", Encoding.ASCII.GetString(Convert.FromBase64String((string)sample["SampleVoicebs64"]), 0, 4));
    }

    [Fact]
    public void DocumentScanner_FailsWithoutALicence()
    {
        // Without a licence file, the scanner capture fails with that message.
        var scan = Only(Capture, Scanner, 0);
        Assert.False((bool)scan["Result"]);
        Assert.Contains("Licence file not found", Errors(scan)[0]);
    }

    [Fact]
    public void Printer_IsListed_AndPrintsAnImage()
    {
        Assert.Contains("PDF", Arr(Only(Check, Printer, 0)["ListDev"]).Cast<Dictionary<string, object>>().Select(d => d["Nombre"]));
        using (var bmp = new Bitmap(50, 50))
        using (var ms = new MemoryStream())
        {
            bmp.Save(ms, ImageFormat.Png);
            // The print request uses usedev -1, with a base64 50 x 50 PNG as DATATOPRINT and
            // FILETYPE 2.
            var printed = Only(Capture, Printer, -1, ("DATATOPRINT", Convert.ToBase64String(ms.ToArray())), ("FILETYPE", "2"));
            Assert.True((bool)printed["Result"], string.Join(";", Errors(printed)));
        }
    }

    [Fact]
    public void SignPad_IsListed_AndCapturesASignature()
    {
        string pad = service.Reader("signpad", "SIGMA-1");
        // The pad file holds a type line, then 80 point lines whose x runs from 40 to 119 and
        // whose y cycles from 80 to 88, then a tap at 250, 20.
        File.WriteAllLines(Path.Combine(pad, "pad.txt"), new[] { "type 1" }
            .Concat(Enumerable.Range(0, 80).Select(i => $"point {40 + i} {80 + i % 9} 500 {i * 4}")).Append("tap 250 20"));
        Assert.Equal("SIGMA-1", ((Dictionary<string, object>)Arr(Only(Check, Signer, 0)["ListDev"])[0])["Nombre"]);
        // DATATOPRINT is a JSON string literal, quotes included.
        var signed = Only(Capture, Signer, 0, ("DATATOPRINT", "\"bb\""));
        Assert.True((bool)signed["Result"], string.Join(";", Errors(signed)));
        Assert.Equal("BM", Encoding.ASCII.GetString(Convert.FromBase64String((string)signed["ImageSign"]), 0, 2));
    }
}

/// <summary>
/// This class uses its own Service, not the shared one, because Method -1 ends the host. The
/// request throws since no normal answer comes, and the process must exit within 10 seconds.
/// Dispose then removes its folders.
/// </summary>
public class ResetTests
{
    [Fact]
    public void Reset_EndsTheService()
    {
        using (var service = new Service())
        {
            Assert.ThrowsAny<Exception>(() => service.Get("Method=-1&Device=2&usedev=0&RESOLUTION=0&Ruta=&Wait=1&wait_with_code=1"));
            Assert.True(service.Process.WaitForExit(10000));
        }
    }
}
