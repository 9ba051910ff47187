/*
 * Reads the machine name, plus the MAC and IPv4 address of one active network card, once in the
 * constructor, and exposes them through getters. If no card qualifies, the MAC and IP stay empty.
 */
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos
{
    public class HostUtils
    {
        readonly string nombrePC;
        readonly string mac = "";
        readonly string ipStr = "";
        public HostUtils()
        {
            this.nombrePC = Environment.MachineName;
            NetworkInterface[] cards = NetworkInterface.GetAllNetworkInterfaces();
            foreach (NetworkInterface networkCard in cards)
            {
                if (networkCard.OperationalStatus == OperationalStatus.Up && networkCard.NetworkInterfaceType != NetworkInterfaceType.Loopback)
                {
                    mac = networkCard.GetPhysicalAddress().ToString();

                    // The first card that is up, is not loopback and has a non-empty physical
                    // address wins. Its last IPv4 unicast address is kept, and the loop stops
                    // there.
                    if (mac != null && mac != "")
                    {
                        foreach (var ip in networkCard.GetIPProperties()
                                .UnicastAddresses.Where(ip => ip.Address.AddressFamily == AddressFamily.InterNetwork))
                        {
                            ipStr = ip.Address.ToString();
                        }
                        // Dashes go in at positions 2, 5, 8, 11 and 14, so "001122AABBCC" becomes
                        // "00-11-22-AA-BB-CC".
                        for (int i = 1; i < 6; i++)
                            mac = mac.Insert((2 * i) + (i - 1), "-");

                        break;
                    }
                }
            }
        }
        public string getNombeHost()
        {
            return nombrePC;
        }

        public string getIPHost()
        {
            return ipStr;
        }

        public string getMACHost()
        {
            return mac;
        }
    }
}
