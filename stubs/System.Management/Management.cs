// Stand-in for System.Management (WMI), which Mono does not implement. It answers the few WMI
// classes the hardware id queries from this machine's /sys/class/dmi/id files and /proc/cpuinfo.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace System.Management
{
    public class PropertyData
    {
        internal PropertyData(string name, object value) { Name = name; Value = value; }
        public string Name { get; }
        public object Value { get; }
    }

    /// <summary>
    /// The stub only enumerates its properties. The System.Management collection can also be
    /// indexed by property name, so code that looks a property up by name does not compile against
    /// this stub.
    /// </summary>
    public class PropertyDataCollection : IEnumerable
    {
        private readonly List<PropertyData> items;
        internal PropertyDataCollection(List<PropertyData> items) { this.items = items; }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class ManagementObject
    {
        internal ManagementObject(List<PropertyData> properties) { Properties = new PropertyDataCollection(properties); }
        public PropertyDataCollection Properties { get; }
    }

    public class ManagementObjectCollection : IEnumerable
    {
        private readonly List<ManagementObject> items;
        internal ManagementObjectCollection(List<ManagementObject> items) { this.items = items; }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class ManagementObjectSearcher
    {
        private readonly string wmiClass;

        public ManagementObjectSearcher(string queryString)
        {
            // Only the last word of the query is kept as the class name, unlike WMI, which parses
            // the whole WQL statement. A query with a WHERE clause therefore gives a wrong class
            // name here and ends in ManagementException.
            wmiClass = queryString.Split(' ').Last();
        }

        public ManagementObjectCollection Get()
        {
            var objects = new List<ManagementObject>();
            switch (wmiClass)
            {
                case "Win32_BaseBoard":
                    objects.Add(Dmi(("Manufacturer", "board_vendor"), ("Product", "board_name"), ("SerialNumber", "board_serial"), ("Version", "board_version")));
                    break;
                case "Win32_BIOS":
                    objects.Add(Dmi(("Manufacturer", "bios_vendor"), ("SMBIOSBIOSVersion", "bios_version"), ("ReleaseDate", "bios_date")));
                    break;
                case "Win32_MotherboardDevice":
                    objects.Add(new ManagementObject(new List<PropertyData> { new PropertyData("DeviceID", "Motherboard") }));
                    break;
                case "Win32_Processor":
                    objects.AddRange(Processors());
                    break;
                default:
                    throw new ManagementException("Invalid class " + wmiClass);
            }
            return new ManagementObjectCollection(objects);
        }

        private static ManagementObject Dmi(params (string property, string file)[] map)
        {
            var properties = new List<PropertyData>();
            foreach (var (property, file) in map)
            {
                string path = Path.Combine("/sys/class/dmi/id", file);
                string value = null;
                // A DMI file that is missing or unreadable without root gives a null value rather
                // than an error. For example, board_serial is often readable only by root.
                try { if (File.Exists(path)) value = File.ReadAllText(path).Trim(); }
                catch (UnauthorizedAccessException) { }
                properties.Add(new PropertyData(property, value));
            }
            return new ManagementObject(properties);
        }

        // One object per physical package, as WMI gives one Win32_Processor per socket.
        private static IEnumerable<ManagementObject> Processors()
        {
            var packages = new SortedDictionary<string, Dictionary<string, string>>();
            var current = new Dictionary<string, string>();
            foreach (string line in File.ReadAllLines("/proc/cpuinfo").Concat(new[] { "" }))
            {
                int colon = line.IndexOf(':');
                if (colon >= 0)
                {
                    current[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
                    continue;
                }
                if (current.Count == 0) continue;
                current.TryGetValue("physical id", out string id);
                if (!packages.ContainsKey(id ?? "0")) packages[id ?? "0"] = current;
                current = new Dictionary<string, string>();
            }
            foreach (var cpu in packages.Values)
            {
                string Get(string key) => cpu.TryGetValue(key, out string v) ? v : null;
                object Count(string key) => uint.TryParse(Get(key), out uint n) ? (object)n : null;
                // Each processor object carries only these three properties, unlike WMI's
                // Win32_Processor, which has many more. A property is null when /proc/cpuinfo
                // lacks its key or holds a count that is not a number.
                yield return new ManagementObject(new List<PropertyData>
                {
                    new PropertyData("Manufacturer", Get("vendor_id") ?? Get("CPU implementer")),
                    new PropertyData("NumberOfCores", Count("cpu cores")),
                    new PropertyData("NumberOfLogicalProcessors", Count("siblings")),
                });
            }
        }
    }

    public class ManagementException : Exception
    {
        public ManagementException(string message) : base(message) { }
    }
}
