using System;
using System.IO;
using System.Linq;
using System.Text;
using Norratix.VoiceReader;
using Xunit;

public class VoiceCaptureTests : IDisposable
{
    private readonly string devices = Path.Combine(Path.GetTempPath(), "mics" + Guid.NewGuid().ToString("N"));

    public VoiceCaptureTests() { Directory.CreateDirectory(devices); Environment.SetEnvironmentVariable("BIOMETRIZE_DEVICES", devices); }

    public void Dispose() { Directory.Delete(devices, true); }

    // A 16-bit mono wav of the given rate and length, a 440 Hz tone.
    private void Microphone(string name, int rate, int seconds)
    {
        string dir = Path.Combine(devices, "microphone", name);
        Directory.CreateDirectory(dir);
        int samples = rate * seconds;
        using (var w = new BinaryWriter(File.Create(Path.Combine(dir, "voice.wav"))))
        {
            w.Write(Encoding.ASCII.GetBytes("RIFF")); w.Write(36 + samples * 2); w.Write(Encoding.ASCII.GetBytes("WAVEfmt "));
            w.Write(16); w.Write((short)1); w.Write((short)1); w.Write(rate); w.Write(rate * 2); w.Write((short)2); w.Write((short)16);
            w.Write(Encoding.ASCII.GetBytes("data")); w.Write(samples * 2);
            for (int i = 0; i < samples; i++) w.Write((short)(8000 * Math.Sin(2 * Math.PI * 440 * i / rate)));
        }
    }

    [Fact]
    public void Microphones_AreListedWithTheRatesUpToTheirMaximum()
    {
        Microphone("Mic A", 8000, 1);
        Microphone("Mic B", 22050, 1);
        var capture = new CalrilixVoiceCapture();
        Assert.Equal(new[] { "Mic A", "Mic B" }, capture.GetListAudioCapture().Select(m => m.Nombre));
        Assert.Equal(new[] { "8 kHz", "11,025 kHz", "22,05 kHz" }, capture.GetResolutions(1).Select(r => r.Nombre));
    }

    [Fact]
    public void GetVoceSampleEnrroll_RecordsTenSeconds()
    {
        Microphone("Mic A", 8000, 12);
        var capture = new CalrilixVoiceCapture();
        capture.GetListAudioCapture();
        capture.GetResolutions(0);
        byte[] sample = capture.GetVoceSampleEnrroll(0, out var errors, out _);
        Assert.Empty(errors);
        Assert.Equal("RIFF", Encoding.ASCII.GetString(sample, 0, 4));
        int seconds = BitConverter.ToInt32(sample, 40) / 16000;
        Assert.Equal(10, seconds);
        // The recording's capture is released: another sample needs the device chosen again.
        Assert.Null(capture.GetVoceSampleEnrroll(0, out _, out _));
    }

    [Fact]
    public void GetVoceSampleEnrroll_WithNoDeviceChosenGivesNull()
    {
        Assert.Null(new CalrilixVoiceCapture().GetVoceSampleEnrroll(0, out _, out _));
    }
}
