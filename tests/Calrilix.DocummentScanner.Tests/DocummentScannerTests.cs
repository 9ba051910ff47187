using System;
using System.IO;
using Calrilix.DocummentScanner;
using Xunit;

public class DocummentScannerTests
{
    private readonly string dir = Path.Combine(Path.GetTempPath(), "scan" + Guid.NewGuid().ToString("N"));

    public DocummentScannerTests() { Directory.CreateDirectory(dir); }

    [Fact]
    public void Init_WithoutALicenceFileSaysSo()
    {
        var scanner = new DocummentScanner(dir);
        scanner.init(out var errors);
        Assert.Contains("Licence file not found", Assert.Single(errors));
    }

    [Fact]
    public void Init_WithAKeyTheSdkRefuses_ReportsTheLicence_AndNothingIsScanned()
    {
        File.WriteAllText(Path.Combine(dir, "CSSNLicense.ini"), "[Data]\r\nLicense=ABCD-1234\r\n");
        var scanner = new DocummentScanner(dir);
        Assert.False(scanner.init(out var errors));
        Assert.Equal(new[] { "Error: Expired Licence" }, errors);
        Assert.Null(scanner.GetImageEnroll(DocummentScanner.SCANNERID.ONE, out errors));
        Assert.Empty(errors);
        scanner.abort();
        scanner.deinit();
    }
}
