using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;

// Test helper: the service host (Belralix.exe) started from a copy of this test's output, with its
// own settings, port and devices folder, and the requests the clients send to it.
public class Service : IDisposable
{
    /// <summary>
    /// Field initializers run before the constructor body, so both folders are fixed before
    /// anything is created. The "N" format gives the GUID as 32 hex digits with no dashes, so each
    /// Service gets folders of its own.
    /// </summary>
    public readonly string Devices = Path.Combine(Path.GetTempPath(), "svcdev" + Guid.NewGuid().ToString("N"));
    public readonly string Home = Path.Combine(Path.GetTempPath(), "svc" + Guid.NewGuid().ToString("N"));
    public readonly int Port;
    public readonly Process Process;

    public Service() : this(FreePort()) { }

    protected Service(int port)
    {
        Port = port;
        Directory.CreateDirectory(Devices);
        // Reader makes Devices/microphone/Mic A and Microphone fills it, both before the process
        // starts.
        Microphone(Reader("microphone", "Mic A"));
        // The whole test output, Belralix.exe included, is copied into Home, which becomes the
        // service's working directory; Copy would throw on a file already there, which a fresh
        // Home never has.
        Copy(AppDomain.CurrentDomain.BaseDirectory, Home);
        Directory.CreateDirectory(Path.Combine(Home, "MasiveData"));
        // Prefix carries the chosen port. SerialCOM names a port that does not exist, which is why
        // the barcode tests expect a missing reader. PathMasiveData points at the folder made just
        // above.
        File.WriteAllText(Path.Combine(Home, "Belralix.exe.config"), $@"<?xml version=""1.0"" encoding=""utf-8""?>
<configuration><appSettings>
  <add key=""Path"" value=""Formatos/"" /><add key=""PathExe"" value=""."" /><add key=""PathMasiveData"" value=""MasiveData/"" />
  <add key=""SerialCOM"" value=""/dev/ttyNONE"" /><add key=""IrisScore"" value=""10"" /><add key=""IrisArea"" value=""10"" />
  <add key=""Prefix"" value=""https://+:{Port}/"" /><add key=""MFDatabase"" value=""MFEnterprise.db"" />
</appSettings></configuration>");
        // The certificate must be in place before the process starts, under the Home that becomes
        // its HOME.
        Certificate(Path.Combine(Home, ".config", ".mono", "httplistener"), Port);
        var start = new ProcessStartInfo("mono", "Belralix.exe") { WorkingDirectory = Home, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
        start.EnvironmentVariables["BIOMETRIZE_DEVICES"] = Devices;
        // A home of its own: the certificate served is this test's, and the user's stays as it is.
        start.EnvironmentVariables["HOME"] = Home;
        // Without XDG_CONFIG_HOME, the per-user config folder Mono resolves falls back to
        // $HOME/.config, which is where the certificate was written.
        start.EnvironmentVariables.Remove("XDG_CONFIG_HOME");
        // MONO_IOMAP=all makes Mono match file paths without regard to case and backslashes.
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        Process = Process.Start(start);
        // Standard output and error both go to Home/service.log; their handlers can run on
        // separate threads, which the lock in Log serializes.
        Process.OutputDataReceived += (s, e) => Log(e.Data);
        Process.BeginOutputReadLine();
        Process.ErrorDataReceived += (s, e) => Log(e.Data);
        Process.BeginErrorReadLine();
        // The callback accepts every certificate, so the test's self-made one passes; it is set
        // for the whole test process.
        ServicePointManager.ServerCertificateValidationCallback = (sender, certificate, chain, errors) => true;
        // Up to 100 tries, 200 ms apart after each failure, is about 20 seconds plus request time.
        // The first answered GET ends the constructor, and a process that has exited stops the
        // loop early.
        for (int i = 0; i < 100 && !Process.HasExited; i++)
        {
            try { Get(""); return; } catch (WebException) { Thread.Sleep(200); }
        }
        string log = Path.Combine(Home, "service.log");
        if (!Process.HasExited) Process.Kill();
        throw new InvalidOperationException("The service did not start. " + (Process.HasExited ? "It exited: " : "") + (File.Exists(log) ? File.ReadAllText(log) : ""));
    }

    // The service's output, kept beside it.
    private void Log(string line)
    {
        // The directory check keeps late output lines from throwing after Dispose has deleted
        // Home.
        lock (this)
            if (Directory.Exists(Home)) File.AppendAllText(Path.Combine(Home, "service.log"), line + "\n");
    }

    private static int FreePort()
    {
        // Port 0 lets the system choose a free port; the listener is stopped at once so the
        // service can bind that port.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        return port;
    }

    private static void Copy(string from, string to)
    {
        Directory.CreateDirectory(to);
        foreach (string file in Directory.GetFiles(from)) File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
        foreach (string dir in Directory.GetDirectories(from)) Copy(dir, Path.Combine(to, Path.GetFileName(dir)));
    }

    // The certificate Mono's HttpListener serves on the port, made by the start script's certificate.sh.
    private static void Certificate(string dir, int port)
    {
        // The script is found four levels up from the test output, under src/Belralix. WaitForExit
        // makes sure its files exist before the service reads them.
        string script = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "Belralix", "certificate.sh"));
        using (var p = Process.Start(new ProcessStartInfo("bash", $"\"{script}\" {port} \"{dir}\" 2") { UseShellExecute = false }))
            p.WaitForExit();
    }

    public string Get(string query)
    {
        // An empty query asks for the bare root URL. GetResponse throws WebException while nothing
        // listens yet, which the start loop relies on.
        var request = (HttpWebRequest)WebRequest.Create($"https://localhost:{Port}/" + (query == "" ? "" : "?" + query));
        request.Timeout = 120000;
        using (var response = request.GetResponse())
        using (var reader = new StreamReader(response.GetResponseStream()))
            return reader.ReadToEnd();
    }

    // A request as the clients send it, with the parameters given in place of the defaults.
    public Dictionary<string, object>[] Ask(int method, int device, int usedev, params (string, string)[] values)
    {
        // These are every parameter the clients send, with default values; keys given in values
        // replace these or are added.
        var query = new Dictionary<string, string>
        {
            ["Method"] = method.ToString(), ["Device"] = device.ToString(), ["usedev"] = usedev.ToString(), ["TimeOut"] = "10",
            ["EyeSubtype"] = "3", ["Wait"] = "1", ["wait_with_code"] = "1", ["IMAGETYPE"] = "0", ["RESOLUTION"] = "0", ["NFINGER"] = "4",
            ["EXTRACTTEMPLATE"] = "0", ["IrisTemplate"] = "", ["FingerTemplate"] = "", ["ImgFingerFormat"] = "1", ["Ruta"] = "",
            ["JSONFORMAT"] = "1", ["TEMPLATELIB"] = "0",
        };
        foreach (var (key, value) in values) query[key] = value;
        // Only values are escaped, so a key is sent as written: ("Ruta&x", "") adds "Ruta&x=" to
        // the query, giving the service a parameter named x.
        string json = Get(string.Join("&", query.Select(p => p.Key + "=" + Uri.EscapeDataString(p.Value))));
        // The answer is a JSON array of objects; the length limit is raised because answers carry
        // base64 images.
        return new JavaScriptSerializer { MaxJsonLength = int.MaxValue }.Deserialize<object[]>(json).Cast<Dictionary<string, object>>().ToArray();
    }

    // The voice reader lists the microphones there are when the service starts: this one is there.
    private static void Microphone(string dir)
    {
        // This is a 12-second PCM WAV at 8000 samples a second, mono, 16 bits: 96000 samples,
        // 192000 data bytes, a RIFF size of 36 + 192000, a byte rate of 16000 and a block align of
        // 2. The sawtooth i % 40 * 200 climbs from 0 to 7800 and repeats every 40 samples, 200
        // times a second.
        using (var w = new BinaryWriter(File.Create(Path.Combine(dir, "voice.wav"))))
        {
            int rate = 8000, samples = rate * 12;
            w.Write(Encoding.ASCII.GetBytes("RIFF")); w.Write(36 + samples * 2); w.Write(Encoding.ASCII.GetBytes("WAVEfmt "));
            w.Write(16); w.Write((short)1); w.Write((short)1); w.Write(rate); w.Write(rate * 2); w.Write((short)2); w.Write((short)16);
            w.Write(Encoding.ASCII.GetBytes("data")); w.Write(samples * 2);
            for (int i = 0; i < samples; i++) w.Write((short)(i % 40 * 200));
        }
    }

    public string Reader(string kind, string name)
    {
        // CreateDirectory leaves an existing folder and its files as they are, so tests may call
        // Reader again for the same reader.
        string dir = Path.Combine(Devices, kind, name);
        Directory.CreateDirectory(dir);
        return dir;
    }

    public void Dispose()
    {
        // The process is stopped and waited for before its folders are deleted.
        if (!Process.HasExited) Process.Kill();
        Process.WaitForExit();
        Directory.Delete(Devices, true);
        Directory.Delete(Home, true);
    }
}
