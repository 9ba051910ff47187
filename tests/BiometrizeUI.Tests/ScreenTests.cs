using System;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using BiometrizeUI;
using Xunit;

// The screen's tabs, behind the licence check, with stand-in devices and no service.
public class ScreenTests : DevicesFolder
{
    private readonly string config = Path.GetTempFileName();

    [Fact]
    public void FingerprintTab_AsksForAFingerFirst()
    {
        var form = Screen.BehindTheLicence(config);
        Assert.Equal(new[] { "Seleccione qué dedo va a enrolar." }, Screen.Dialogs(() => Screen.Click(form, "btn_enroll_Click")));
    }

    [Fact]
    public void FaceTab_TakesThePhotoOfTheConfiguredCamera()
    {
        using (var frame = new Bitmap(320, 240)) { using (var g = Graphics.FromImage(frame)) g.Clear(Color.Green); frame.Save(Path.Combine(Reader("camera", "Cam A"), "frame.png"), ImageFormat.Png); }
        var form = Screen.BehindTheLicence(config);
        Screen.Call(form, "StartVideoCapture", 2);
        for (int i = 0; i < 50 && Screen.Get<AForge.Controls.VideoSourcePlayer>(form, "videoCamIdentify").GetCurrentVideoFrame() == null; i++) Thread.Sleep(100);
        Screen.Click(form, "btn_takeImage_Click");
        using (var photo = new Bitmap(new MemoryStream(Convert.FromBase64String(form.Photo))))
            Assert.Equal(Color.Green.ToArgb(), photo.GetPixel(10, 10).ToArgb());
        Screen.Get<AForge.Controls.VideoSourcePlayer>(form, "videoCamIdentify").Stop();
    }

    [Fact]
    public void ConfigTab_SavesCameraAndBarcodeToTheirLines()
    {
        using (var frame = new Bitmap(320, 240)) frame.Save(Path.Combine(Reader("camera", "Cam A"), "frame.png"), ImageFormat.Png);
        var form = Screen.BehindTheLicence(config);
        Screen.Call(form, "FillCapture");
        var devices = Screen.Get<ComboBox>(form, "combo_DeviceList");
        devices.SelectedIndex = 0;
        var resolutions = Screen.Get<ComboBox>(form, "combo_Resolutions");
        Assert.Equal(new object[] { "320 x 240", "160 x 120" }, resolutions.Items.Cast<object>());
        resolutions.SelectedIndex = 1;
        Screen.Click(form, "btn_SaveConfig_Click");
        // This machine's serial ports are listed (Mono names them /dev/ttyS0 and the like).
        var ports = Screen.Get<ComboBox>(form, "combo_barCode");
        Assert.Equal(System.IO.Ports.SerialPort.GetPortNames(), ports.Items.Cast<string>());
        ports.SelectedIndex = 0;
        Screen.Click(form, "btn_saveFingerPReader_Click");
        Screen.Get<AForge.Controls.VideoSourcePlayer>(form, "videoCamConf").Stop();
        Assert.Equal(new[] { "Camera: 0,1;", "SignPad: 0;", $"Barcode: {ports.Items[0]};" }, File.ReadAllLines(config));
    }

    [Fact]
    public void Finish_MergesTheTwoFingers_AndCancelClearsAll()
    {
        string sensor = Path.Combine(Reader("secugen", "SG-1"), "finger.bmp");
        var reader = new Calrilix.FingerReader.Secugen.SecugenReader();
        reader.init();
        Finger(sensor, 1);
        byte[] first = reader.GetImageEnroll(out _, out _, out _);
        Finger(sensor, 2);
        byte[] second = reader.GetImageEnroll(out _, out _, out _);
        var form = Screen.BehindTheLicence(config);
        form.GetType().GetProperty("arrayTemplate", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
            .SetValue(form, new[] { Convert.ToBase64String(first), Convert.ToBase64String(second) });
        Screen.Click(form, "btn_finish_Click");
        Assert.Equal(1, form.Response);
        byte[] both = Convert.FromBase64String(form.Template);
        Assert.True(Secugen.Sdk.FingerSensor.Match(both, first));
        Assert.True(Secugen.Sdk.FingerSensor.Match(both, second));

        var cancelled = Screen.BehindTheLicence(config);
        cancelled.Photo = "x";
        cancelled.Template = "y";
        cancelled.Person = new Person("1");
        Screen.Click(cancelled, "btn_cancel_Click");
        Assert.Equal(0, cancelled.Response);
        Assert.Null(cancelled.Photo);
        Assert.Null(cancelled.Template);
        Assert.Null(cancelled.Person);
    }

    [Fact]
    public void WithoutTheService_TheHandlerSaysSo()
    {
        object[] devices = null;
        Assert.Equal(new[] { "Error de conexión con el servicio biométrico" }, Screen.Dialogs(() => devices = (object[])Screen.Handler("getDevice", 9)));
        Assert.Null(devices);
        Assert.False((bool)Screen.Handler("validateDevice"));
    }
}

// The screen and its handler against the service on https://localhost:10000/, as it asks it.
public class ServiceScreenTests : IClassFixture<ServiceScreenTests.LocalService>
{
    public class LocalService : Service { public LocalService() : base(10000) { } }

    private readonly Service service;
    private readonly string config = Path.GetTempFileName();

    public ServiceScreenTests(LocalService service)
    {
        this.service = service;
        Environment.SetEnvironmentVariable("BIOMETRIZE_DEVICES", service.Devices);
    }

    [Fact]
    public void SignTab_ListsThePadsAndCapturesTheSignature()
    {
        string pad = service.Reader("signpad", "SIGMA-1");
        File.WriteAllLines(Path.Combine(pad, "pad.txt"), new[] { "type 1" }
            .Concat(Enumerable.Range(0, 80).Select(i => $"point {40 + i} {80 + i % 9} 500 {i * 4}")).Append("tap 250 20"));
        var form = Screen.BehindTheLicence(config);
        Screen.Call(form, "GetSignPad");
        Assert.Equal(new object[] { "[0]SIGMA-1" }, Screen.Get<ComboBox>(form, "combo_signPad").Items.Cast<object>());
        Screen.Click(form, "btn_captureSign_Click");
        Assert.Equal("BM", System.Text.Encoding.ASCII.GetString(Convert.FromBase64String(form.Sign), 0, 2));
    }

    // A capture that succeeds opens another screen, whose licence check ends the process here, so
    // only the device check is tried: a reader that times out without a finger is there.
    [Fact]
    public void FingerReader_IsValidatedByItsTimeout()
    {
        File.Delete(Path.Combine(service.Reader("torvinix", "TV-1"), "finger.bmp"));
        Assert.True((bool)Screen.Handler("validateDevice"));
    }

    [Fact]
    public void BarcodeTab_ShowsTheMissingReader()
    {
        var form = Screen.BehindTheLicence(config);
        Assert.Equal(new[] { "No se encontraron dispositivos biométricos" }, Screen.Dialogs(() => Screen.Click(form, "btn_CodeBarCapture_Click")));
        Assert.Equal("", Screen.Get<TextBox>(form, "txt_Identification").Text);
        Assert.Equal("", form.BC2D);
    }
}

// The programs that open the screen end at the licence check on this machine.
public class LicenceTests
{
    [Fact]
    public void TheConsoleAsksItsQuestions_AndEndsAtTheLicenceMessage()
    {
        string dir = Path.Combine(Path.GetTempPath(), "console" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string program = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BiometrizeCaptureToolConfig.exe");
        var start = new ProcessStartInfo("mono", "\"" + program + "\"")
        {
            WorkingDirectory = dir, UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true,
        };
        start.EnvironmentVariables.Remove("MONO_IOMAP"); // run as the README runs it
        using (var console = Process.Start(start))
        {
            // No barcode reader: the leading 0 is an answer of its own.
            console.StandardInput.Write("0\n1\n1\n1\n");
            console.StandardInput.Flush();
            // First it says that the config file is missing, then makes it.
            Thread.Sleep(4000);
            Process.Start("xdotool", "key Return").WaitForExit();
            Assert.Equal("creating config file", console.StandardOutput.ReadLine());
            Assert.Equal("lector de codigo de barras", console.StandardOutput.ReadLine());
            Assert.Equal("pad de firma", console.StandardOutput.ReadLine());
            Assert.Equal("camara", console.StandardOutput.ReadLine());
            Assert.Equal("lector de huella", console.StandardOutput.ReadLine());
            // The screen shows "Licencia Invalida" and waits; pressing Enter ends the process.
            Thread.Sleep(4000);
            Assert.False(console.HasExited);
            Process.Start("xdotool", "key Return").WaitForExit();
            Assert.True(console.WaitForExit(10000));
            Assert.NotEqual(0, console.ExitCode);
        }
        // The file the console made is the one its screen reads (Mono keeps the backslash path as a file name in the working directory).
        string config = System.Configuration.ConfigurationManager.OpenExeConfiguration(program).AppSettings.Settings["config"].Value;
        Assert.Contains(Path.Combine(dir, config), Directory.GetFiles(dir));
        Directory.Delete(dir, true);
    }
}
