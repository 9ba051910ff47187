using System;
using System.IO;
using LicenseGenerator;
using Xunit;

public class GeneratorTests
{
    [Fact]
    public void GenerateHash_IsBase64OfSha512()
    {
        Assert.Equal("3a81oZNherrMQXNJriBBMRLm+k6JqX6iCp7u5ktV05ohkpkqJ0/BqDa6PCOj/uu9RU1EI2Q86A4qmslPpUyknw==",
            Generator.GenerateHash("abc"));
    }

    [Fact]
    public void GenerateSerial_EncodesLetterSumsAndDeviceCount()
    {
        // "Calrilix": sum 824, vowels a+i+i = 307, consonants 517. "Ab": vowel 65, consonant 98.
        // "X": consonant 88. Three devices.
        Assert.Equal("33c-fe-136-44-208-bd", Generator.GenerateSerial("Ab", "X", 3));
    }

    [Fact]
    public void LicenseFiles_HoldHashAndSerial_AndSerialGivesDeviceCount()
    {
        string dir = Path.Combine(Path.GetTempPath(), "lic" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string old = Environment.CurrentDirectory;
        try
        {
            Environment.CurrentDirectory = dir;
            Assert.Equal(0, Generator.getMaxNumberOfDevices("TestComponent"));
            Generator.generateLicenseFiles("board: test", "Customer", "TestComponent", 7, dir);
            string serial = Generator.GenerateSerial("Customer", "TestComponent", 7);
            Assert.Equal(serial, File.ReadAllText("TestComponent.sn"));
            Assert.Equal(Generator.GenerateHash(Generator.GenerateHash("board: test") + "TestComponent" + serial),
                File.ReadAllText("TestComponent.lic"));
            Assert.Equal(7, Generator.getMaxNumberOfDevices("TestComponent"));
        }
        finally
        {
            Environment.CurrentDirectory = old;
            Directory.Delete(dir, true);
        }
    }
}
