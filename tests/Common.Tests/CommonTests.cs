/*
 * Two test classes. ProxyTests runs an HttpListener on a free loopback port that answers every
 * request with JSON whose codigo is the request body's length. It then reads the newest
 * TransactionLog row and its TransactionDetail from FendanexBridge.db, to check what Proxy
 * recorded for each call. ToolsTests checks the utilities: AES round trips, conversions and frame
 * strings, host data and distance, running a process, CMS signing, and the temp-file helpers.
 */
using System.Collections.ObjectModel;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using co.gov.FENDANEX.Standalone.NET.Common.Utilities;
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools;
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos;
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital;
using Microsoft.Data.Sqlite;
using Xunit;

/// <summary>
/// The property names are lowercase to match the JSON keys the test server sends.
/// </summary>
public class Answer { public string? version { get; set; } public int codigo { get; set; } }

// Proxy calls against a web server on this machine, and the transaction rows they leave.
public class ProxyTests : IDisposable
{
    private readonly HttpListener listener = new();
    private readonly string prefix;
    private readonly List<string> bodies = new();

    public ProxyTests()
    {
        // Port 0 makes the system pick a free port. The probe is stopped so the listener can bind
        // that same port.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        prefix = $"http://127.0.0.1:{port}/";
        listener.Prefixes.Add(prefix);
        listener.Start();
        // Serve runs in the background for the instance's lifetime and is not awaited.
        Task.Run(Serve);
    }

    // /referencias/... answers JSON with the request's body length; anything under /missing is a 404.
    private async Task Serve()
    {
        while (listener.IsListening)
        {
            HttpListenerContext context;
            // GetContextAsync throws once Dispose stops the listener, which ends the loop.
            try { context = await listener.GetContextAsync(); } catch { return; }
            string body = new StreamReader(context.Request.InputStream).ReadToEnd();
            // The lock is needed because Serve's thread adds to the list while the tests read it.
            lock (bodies) bodies.Add(body);
            context.Response.StatusCode = context.Request.Url!.AbsolutePath.StartsWith("/missing") ? 404 : 200;
            // codigo is the body length, so a GET with no body gets 0 and a POST gets its JSON
            // length.
            byte[] answer = Encoding.UTF8.GetBytes($"{{\"version\":\"2.1\",\"codigo\":{body.Length}}}");
            context.Response.OutputStream.Write(answer);
            context.Response.Close();
        }
    }

    public void Dispose() { listener.Stop(); }

    /// <summary>
    /// Takes the highest log Id that has a detail row, which is the transaction from the latest
    /// call.
    /// </summary>
    private static (long status, long operation, long? code, string? url, string? requestBody, string? responseBody) LastTransaction()
    {
        // The database is read from the test's base directory, where Proxy's log is expected.
        using var connection = new SqliteConnection("Data Source=" + Path.Combine(AppContext.BaseDirectory, "FendanexBridge.db"));
        connection.Open();
        using var command = connection.CreateCommand();
        command.CommandText = "SELECT l.Status, l.OperationId, d.ResponseCode, d.RequestURL, d.RequestBody, d.ResponseBody FROM TransactionLog l JOIN TransactionDetail d ON d.TransactionLogId = l.Id ORDER BY l.Id DESC LIMIT 1";
        using var reader = command.ExecuteReader();
        reader.Read();
        return (reader.GetInt64(0), reader.GetInt64(1), reader.IsDBNull(2) ? null : reader.GetInt64(2), reader.GetString(3),
            reader.IsDBNull(4) ? null : reader.GetString(4), reader.IsDBNull(5) ? null : reader.GetString(5));
    }

    [Fact]
    public void Get_AnswersAndRecordsTheTransaction_AndAnErrorIsRecordedToo()
    {
        var answer = new Proxy<Answer>().Get(prefix + "referencias/ultima-version/3", "token");
        Assert.Equal("2.1", answer.version);
        var row = LastTransaction();
        // The status and operation values are compared as the numbers stored in the log.
        Assert.Equal((2L, 8L, 200L, prefix + "referencias/ultima-version/3"), (row.status, row.operation, row.code, row.url));
        Assert.Equal("{\"version\":\"2.1\",\"codigo\":0}", row.responseBody);

        // The 404 makes Get throw. The logged row for this GET keeps no response code, unlike the
        // failed POST below, which keeps 404.
        var error = Assert.Throws<Exception>(() => new Proxy<Answer>().Get(prefix + "missing/generarLlave"));
        Assert.StartsWith("Error en petición GET a [" + prefix + "missing/generarLlave]", error.Message);
        row = LastTransaction();
        Assert.Equal((3L, 6L, (long?)null), (row.status, row.operation, row.code));
    }

    [Fact]
    public void Post_SendsTheEntityAsJson_AndRecordsIt()
    {
        var sent = new ActiveX { idActivex = "7", sha256 = "ab" };
        var answer = new Proxy<Answer, ActiveX>().Post(prefix + "referencias/proveedor/version", sent);
        // The JSON has no spaces, with idActivex before sha256. It is 31 characters long, and the
        // server echoes that as codigo.
        string json = "{\"idActivex\":\"7\",\"sha256\":\"ab\"}";
        Assert.Equal(json.Length, answer.codigo);
        lock (bodies) Assert.Contains(json, bodies);
        var row = LastTransaction();
        Assert.Equal((2L, 7L, json), (row.status, row.operation, row.requestBody));

        // A long POST that the server refuses is an error, recorded with its code.
        var refused = Assert.Throws<Exception>(() => new Proxy<Answer, ActiveX>().PostWithExtendedTimeout(prefix + "missing/generarEV", "datos"));
        Assert.StartsWith("Error en petición POST a [" + prefix + "missing/generarEV]", refused.Message);
        row = LastTransaction();
        Assert.Equal((3L, 5L, (long?)404), (row.status, row.operation, row.code));
    }
}

public class ToolsTests
{
    [Fact]
    public void CifradoAes_DecryptsWhatItEncrypts_InBothModes()
    {
        // The key is 32 ASCII bytes, the AES-256 key length, passed as Base64.
        string key = Convert.ToBase64String(Encoding.UTF8.GetBytes("0123456789abcdef0123456789abcdef"));
        var aes = new CifradoAes();
        // Both modes must round-trip, and the encrypted text must differ from the input.
        foreach (int mode in new[] { 0, 1 })
        {
            string secret = aes.cifrar("Datos del ciudadano ñ", key, mode);
            Assert.NotEqual("Datos del ciudadano ñ", secret);
            Assert.Equal("Datos del ciudadano ñ", aes.descifrar(secret, key, mode));
        }
    }

    [Fact]
    public void ConvertUtils_AndTheFrames_KeepTheirText()
    {
        Assert.Equal("añb", ConvertUtils.decodeBase64(ConvertUtils.encodeBase64("añb")));
        // Each character becomes one byte: ñ is 0xF1, its Latin-1 code, not its two UTF-8 bytes.
        Assert.Equal(new byte[] { 0x61, 0xF1 }, ConvertUtils.stringToByte("añ"));
        var enrolment = new EstructuraEnrolamiento { biograficos = "b", firma = "f", foto = "p", huellas = "h" };
        // Each part is wrapped in angle brackets in the order biograficos, firma, foto, huellas.
        Assert.Equal("<b><f><p><h>", enrolment.TramaFuncion);
        Assert.Equal("r|t|h1|h2|bc|p|f|1.2.3.4|AA", new DatosTramaEnrolamiento { respuestaProveedor = "r", templateHuella = "t", huella1 = "h1", huella2 = "h2", bc2d = "bc", foto = "p", firma = "f", IP = "1.2.3.4", MAC = "AA" }.generarTramaEnrolamiento());
        // The authentication frame puts MAC before IP, the reverse of the enrolment frame.
        Assert.Equal("r|t|AA|1.2.3.4", new DatosTramaAutenticacion { respuestaProveedor = "r", templateHuella = "t", IP = "1.2.3.4", MAC = "AA" }.generarTramaAutenticacion());
    }

    [Fact]
    public void HostUtils_GivesThisMachinesNameAndNetworkCard_AndGetDistanceIsTheGreatCircle()
    {
        var host = new HostUtils();
        Assert.Equal(Environment.MachineName, host.getNombeHost());
        // Takes the first network card with an address. The host utilities must report the same IP
        // and MAC.
        var card = ProcesosSO.GetNetworkInfo().First(a => a.Ip != "");
        Assert.Equal((card.Ip, card.Mac), (host.getIPHost(), host.getMACHost()));
        // One degree of latitude along a meridian on a sphere of radius about 6,371 km is about
        // 111,195 m, inside the range.
        Assert.InRange(Geolocator.GetDistance(4.0, -74.0, 5.0, -74.0), 111190, 111200);
        Assert.Equal(0, Geolocator.GetDistance(4.6, -74.1, 4.6, -74.1));
    }

    [Fact]
    public void Processes_MoreOutputThanAPipeHoldsEndsTheRun_AndNoWindowToBringForwardIsNoError()
    {
        // Each stream gets 200,000 bytes, more than a pipe holds. The run can only finish within
        // 30 s and return true if both outputs are drained while waiting.
        var run = Task.Run(() => ProcesosSO.EjecutarEXE("/bin/sh", "-c \"head -c 200000 /dev/zero; head -c 200000 /dev/zero >&2\""));
        Assert.True(run.Wait(TimeSpan.FromSeconds(30)) && run.Result);
        // Processes 1 and 2 have no window to bring forward, and the calls must return without
        // throwing.
        ProcesosSO.ColocarProcesoEnPrimerPlano(1);
        ProcesosSO.ColocarProcesoEnPrimerPlano(2);
    }

    [Fact]
    public void FirmaDigital_SignsWithTheCertificate()
    {
        using var key = RSA.Create(2048);
        var request = new CertificateRequest("CN=Firma de prueba", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        using var certificate = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(1));
        // The count of *.txt.bytes files in the temp folder must be the same before and after
        // signing, so signing leaves none behind.
        int signedFiles = Directory.GetFiles(Path.GetTempPath(), "*.txt.bytes").Length;
        byte[] signed = FirmaTool.FirmaDigital(new Collection<X509Certificate2> { certificate }, "texto a firmar");
        Assert.Equal(signedFiles, Directory.GetFiles(Path.GetTempPath(), "*.txt.bytes").Length);
        var message = new SignedCms();
        message.Decode(signed);
        // CheckSignature(true) verifies only the signature, not the chain, which suits a
        // self-signed certificate.
        message.CheckSignature(true);
        // The signed text is embedded in the message as UTF-8.
        Assert.Equal("texto a firmar", Encoding.UTF8.GetString(message.ContentInfo.Content));
        Assert.Equal(certificate.Thumbprint, message.SignerInfos[0].Certificate!.Thumbprint);
        Assert.NotNull(CertificateInfo.GetCertificatesList(CertificateInfo.CreateX509Store()));
    }

    [Fact]
    public void TempFiles_AreWrittenAndReadBack_AndPrintBytesAreParsed()
    {
        // The helpers take a bare file name and place it in the temp folder, as the delete below
        // relies on.
        string name = "fendanex" + Guid.NewGuid().ToString("N") + ".tmp";
        using (var writer = new TempFileWriter(name))
        {
            writer.WriteLine("primera");
            // Text written without a newline still reads back as a line, after which the stream is
            // at its end.
            writer.Write("segunda");
        }
        using (var reader = new TempFileReader(name))
        {
            Assert.Equal("primera", reader.ReadLine());
            Assert.Equal("segunda", reader.ReadLine());
            Assert.True(reader.EndOfStream);
        }
        File.Delete(Path.Combine(Path.GetTempPath(), name));
        // The surrounding quotes are dropped, and "AQID" is Base64 for the bytes 1, 2, 3.
        Assert.Equal(new byte[] { 1, 2, 3 }, co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Impresiones.Util.ConvertStringToBytesArray("\"AQID\""));
    }
}
