using System;
using System.Collections.Generic;
using Belralix;
using Calrilix.ReaderCodeBar;

namespace Calrilix.Biometrics
{
    /// <summary>
    /// The answer of one device to a request, as the service writes it in JSON: its result, errors
    /// and the images, templates, identity or resolutions the device gave.
    /// </summary>
    public class Response
    {
        public Response(DataMachine machine)
        {
            Machine = machine;
        }

        public DataMachine Machine { get; set; }
        public bool Result { get; set; }
        public List<string> Errors { get; } = new List<string>();
        public Commons.DEVICE DevSource { get; set; }
        public string FingerTemplate { get; set; }
        public string Subjecttemplate { get; set; }
        public float QualityFinger { get; set; }
        public List<Dedo> ImageFingerbs64 { get; } = new List<Dedo>();
        public List<float> QualityIris { get; } = new List<float>();
        public string IrisLeftTemplatebs64 { get; set; }
        public string IrisRigthTemplatebs64 { get; set; }
        public string ImageLeftIrisbs64 { get; set; }
        public string ImageRigthIrisbs64 { get; set; }
        public string ImageFacebs64 { get; set; }
        public string ImageFacebs64Mini { get; set; }
        public string SampleVoicebs64 { get; set; }
        public string ImageDocumment { get; set; }
        public string ImageSign { get; set; }
        public List<Calrilix.FaceReader.resolutions> Resolutions { get; } = new List<Calrilix.FaceReader.resolutions>();
        public Person Identity { get; set; }

        /// <summary>A template sent in base64 as its bytes.</summary>
        public static byte[] GetByteTmp(string template)
        {
            return Convert.FromBase64String(template);
        }
    }
}

namespace Calrilix.Comunes
{
    /// <summary>The answer to a device check: the device, whether it is there, and its list.</summary>
    public class ResponseDevicesConected
    {
        public ResponseDevicesConected(DataMachine machine)
        {
            Machine = machine;
        }

        public DataMachine Machine { get; set; }
        public Commons.DEVICE Device { get; set; }
        public bool State { get; set; }
        public List<Device> ListDev { get; set; } = new List<Device>();
    }
}

namespace Calrilix
{
    /// <summary>
    /// This machine's processor use, from /proc/stat: over the last minute (the change since a
    /// sample taken at least a minute ago) and since start, as fractions of 1.
    /// </summary>
    public static class GetCPUUsage
    {
        private static readonly Queue<KeyValuePair<DateTime, long[]>> samples = new Queue<KeyValuePair<DateTime, long[]>>();

        // Busy and total jiffies of all processors.
        private static long[] Sample()
        {
            string[] cpu = System.IO.File.ReadAllLines("/proc/stat")[0].Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            long total = 0, idle = 0;
            for (int i = 1; i < cpu.Length; i++)
            {
                long value = long.Parse(cpu[i]);
                total += value;
                if (i == 4 || i == 5) idle += value;
            }
            return new[] { total - idle, total };
        }

        private static double Share(long[] from, long[] to)
        {
            long total = to[1] - from[1];
            return total <= 0 ? 0 : (double)(to[0] - from[0]) / total;
        }

        public static double CPUUsageTotal
        {
            get { return Share(new long[] { 0, 0 }, Sample()); }
        }

        public static double CPUUsageLastMinute
        {
            get
            {
                lock (samples)
                {
                    long[] now = Sample();
                    samples.Enqueue(new KeyValuePair<DateTime, long[]>(DateTime.Now, now));
                    while (samples.Count > 1 && DateTime.Now - samples.Peek().Key > TimeSpan.FromMinutes(1)) samples.Dequeue();
                    long[] first = samples.Peek().Value;
                    return first == now ? CPUUsageTotal : Share(first, now);
                }
            }
        }
    }
}
