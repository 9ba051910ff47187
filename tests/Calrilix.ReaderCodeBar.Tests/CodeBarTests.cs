/*
 * Tests how CodeBar turns scanned data into a Person. It is built on a serial port path that does
 * not exist, and its private processidentity method is called directly through reflection. Its
 * private Errors and _Person fields are then read back the same way. A fresh instance is used for
 * each scan, so the errors read belong to that scan alone.
 */
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using Calrilix.ReaderCodeBar;
using Xunit;

public class CodeBarTests
{
    /// <summary>
    /// This is the formats folder next to the library assembly, used unless a test passes another
    /// one.
    /// </summary>
    private static readonly string Formats = Path.Combine(Path.GetDirectoryName(typeof(CodeBar).Assembly.Location), "Formatos");

    // The reader's data reach processidentity once the serial port has been quiet for a second;
    // Mono raises no DataReceived, so the tests hand the data to it directly.
    private static Person Read(string data, out List<string> errors, string formats = null)
    {
        var codeBar = new CodeBar("/dev/ttyNONE", formats ?? Formats);
        // Reflection binds these members by name, so renaming processidentity, Errors or _Person
        // in CodeBar breaks these tests at run time, not at compile time.
        typeof(CodeBar).GetMethod("processidentity", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(codeBar, new object[] { data });
        errors = (List<string>)typeof(CodeBar).GetField("Errors", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(codeBar);
        return (Person)typeof(CodeBar).GetField("_Person", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(codeBar);
    }

    /// <summary>
    /// Pads each name field to the fixed 23-character width used in the card layout below.
    /// </summary>
    private static string Field(string text) => text.PadRight(23);

    [Fact]
    public void AMissingReaderIsReported()
    {
        var codeBar = new CodeBar("/dev/ttyNONE", Formats) { timeout = 2 };
        // With no reader at that path, getdev reports false. Getidentity then returns null, and
        // its error names the port.
        Assert.False(codeBar.getdev());
        Assert.Null(codeBar.Getidentity(out var errors));
        Assert.Equal("No se pudo Encotrar el lector de codigo de barras conectado /dev/ttyNONE", errors[0]);
        codeBar.abort();
    }

    [Fact]
    public void TheIdCardLayoutGivesTheIdentity()
    {
        // The layout is "PUBDSK 0000", then the 10-digit number, then four 23-character name
        // fields (two last names, then two first names). After these come "0", the gender letter,
        // the birth date as yyyyMMdd, further digits, and the RH.
        string card = "PUBDSK 00001234567890" + Field("PEREZ") + Field("DE LA CRUZ") + Field("JUAN") + Field("CARLOS") + "0M19800115050011O+ 0000";
        Person person = Read(card, out var errors);
        Assert.Empty(errors);
        Assert.Equal("1234567890", person.NoIdentity);
        // Spaces inside a field are removed as well as the padding, so "DE LA CRUZ" becomes
        // "DELACRUZ".
        Assert.Equal(new[] { "PEREZ", "DELACRUZ" }, person.LastName);
        Assert.Equal(new[] { "JUAN", "CARLOS" }, person.Names);
        Assert.Equal("M", person.Gender);
        // The date 19800115 from the card comes out as 1980-01-15.
        Assert.Equal("1980-01-15", person.Birthdate);
        Assert.Equal("O+", person.RH);
    }

    [Fact]
    public void AShortCardIsNotValid()
    {
        // Data much shorter than the card layout gives no person and exactly one error.
        Assert.Null(Read("PUBDSK 00001234567890PEREZ JUAN 0F1980", out var errors));
        Assert.Equal(new[] { "Formato de carnet no valido" }, errors);
    }

    [Fact]
    public void XmlScansAreMappedToTheIdentityNumber_AndPlainTextIsTheNumberItself()
    {
        Assert.Equal("987654321", Read("\u0002<Documento><NumeroDocumento>987654321</NumeroDocumento><Nombres>ANA</Nombres></Documento>", out _).NoIdentity);
        // Plain text loses its inner space and its trailing \n or \r\n.
        Assert.Equal("55443322", Read("5544 3322\n", out _).NoIdentity);
        Assert.Equal("55443322", Read("5544 3322\r\n", out _).NoIdentity);
    }

    [Fact]
    public void AnXmlScanWithoutItsFormatsIsAnError()
    {
        string missing = Path.Combine(Path.GetTempPath(), "no-formats");
        // With a formats folder that does not exist, XML cannot be mapped. The result is null with
        // a single error that starts with that folder path.
        Assert.Null(Read("<Documento><NumeroDocumento>987654321</NumeroDocumento></Documento>", out var errors, missing));
        Assert.Single(errors);
        Assert.StartsWith("No se pudieron cargar los formatos de " + missing, errors[0]);
    }
}
