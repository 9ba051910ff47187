using System;
using System.Configuration;
using System.Net;
using System.Threading;

namespace Belralix
{
    /// <summary>
    /// The service's host: listens on the prefix of its settings and hands every request to the
    /// processor on a thread of its own. The processor keeps one request at a time, so requests are
    /// served one after another; only a reset (Method=-1) comes in while a capture waits.
    /// </summary>
    public static class Program
    {
        public static void Main()
        {
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
            var settings = ConfigurationManager.AppSettings;
            var machine = new DataMachine(Environment.MachineName);
            var processor = new Processor(settings["SerialCOM"], machine, Convert.ToInt32(settings["IrisScore"]), Convert.ToInt32(settings["IrisArea"]));
            var listener = new HttpListener();
            listener.Prefixes.Add(settings["Prefix"] ?? "https://+:10000/");
            listener.Start();
            Console.WriteLine("Listening on " + string.Join(" ", listener.Prefixes));
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                if (context.Request.QueryString["Method"] == "-1") new Thread(() => processor._ProcessRequest(ref context)).Start();
                else new Thread(() => { lock (processor) processor._ProcessRequest(ref context); }).Start();
            }
        }
    }
}
