/*
 * Defines shared constants and enums naming request fields, methods and device kinds, a helper
 * that turns CPU usage readings into percentages with one decimal, and plain data holders.
 * DataMachine fills its interface list once, in its constructor. It stores a MAC and IPv4 pair for
 * each IPv4 address of each adapter that reports a hardware address, as NetwokrInterface objects.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Web.Script.Serialization;
using Calrilix;
using Calrilix.Comunes;
using Calrilix.Biometrics;
using Calrilix.Hardware;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace Belralix
{
    class GetCPUInfo
    {

        public static double GetInfoMinute()
        {
            // Multiplies the reading by 100 and rounds it to one decimal through the format
            // string, then parses it back. For example, 0.1234 gives "12.3" and then 12.3.
            // Formatting and parsing both use the current culture, so the decimal separator
            // matches.
            return Convert.ToDouble(String.Format("{0:0.0}", GetCPUUsage.CPUUsageLastMinute * 100));
        }

        public static string GetInfoTotal()
        {
            // Uses the same scaling and rounding as GetInfoMinute but keeps the result as text,
            // e.g. 0.5 becomes "50.0".
            return String.Format("{0:0.0}", GetCPUUsage.CPUUsageTotal * 100);
        }

    }
    public class Commons

    {
        /// <summary>
        /// Field-name strings are kept as constants so every user spells them the same way;
        /// changing a value changes the name expected by all code that uses it.
        /// </summary>
        public const string VAR_METHOD = "METHOD";
        public const string VAR_DEVICE = "DEVICE";
        public const string VAR_DATATOPRINT = "DATATOPRINT";
        public const string VAR_IRIS_TEMPLATE = "IRISTEMPLATE";
        public const string VAR_FINGER_TEMPLATE = "FINGERTEMPLATE";
        public const string VAR_TIME_OUT = "TIMEOUT";
        public const string VAR_EYE_SUBTYPE = "EYESUBTYPE";
        public const string VAR_WAIT = "WAIT";
        public const string VAR_WAIT_WITH_CODE = "WAIT_WITH_CODE";
        public const string VAR_DATAREQUIRED = "DATAREQUIRED";
        public const string VAR_IMG_FORMAT_FINGER = "IMGFINGERFORMAT";
        public const string VAR_USEDEV = "USEDEV";
        public const string VAR_IMAGETYPE = "IMAGETYPE";
        public const string VAR_NFINGER = "NFINGER";
        public const string VAR_EXTRACTTEMPLATE = "EXTRACTTEMPLATE";
        public const string VAR_TEMPLATE_LIB = "TEMPLATELIB";
        public const string VAR_RESOL = "RESOLUTION";
        public const string VAR_RUTA = "RUTA";
        public const string VAR_JSONFORMAT = "JSONFORMAT";
        public const string VAR_FILETYPE = "FILETYPE";

        /// <summary>
        /// RESET is -1 and UNKNOWN is 0, so a default-initialised METHOD reads as UNKNOWN.
        /// </summary>
        public enum METHOD
        {
            RESET = -1,
            UNKNOWN = 0,
            ENROLL = 1,
            VERIFY = 2,
            IDENTIFY = 3,
            GETDEVICES = 4,
            GETRESOLUTION = 5
        };

        /// <summary>
        /// Values start at 1, so default(DEVICE), which is 0, matches no named member.
        /// </summary>
        public enum DEVICE
        {
            IRISREAD = 1,
            FINGERREAD = 2,
            CODEBARREAD = 3,
            CAM = 4,
            FILE = 5,
            VOICE = 6,
            DOCUMMENTSCANNER = 7,
            PRINTER = 8,
            SIGNER =9
        };

        /// <summary>
        /// Values run from 0 to 4, so a default FINGER_DEV equals its first member.
        /// </summary>
        public enum FINGER_DEV
        {
            TORVINIX = 0,
            FUTRONIC = 1,
            DIGITALPERSONA = 2,
            M34X4X2 = 3,
            SECUGEN = 4
        }
        public enum JSONFORMAT
        {
            TEXT = 0,
            JSON = 1
        }
        public enum TEMPLATE_LIB
        {
            NEURO = 0,
            MFPRO = 1
        }

    }

    public class DataMachine
    {
        private String _Name;
        private List<NetwokrInterface> _Interface;

        public string Name
        {
            get { return _Name; }
            set { _Name = value; }
        }

        public List<NetwokrInterface> Interface
        {
            get { return _Interface; }
            set { _Interface = value; }
        }


        /// <summary>
        /// The list must exist before GetMacAddress runs, because that method only appends to it;
        /// swapping these two steps would throw a NullReferenceException.
        /// </summary>
        public DataMachine(String name)
        {
            _Interface = new List<NetwokrInterface>();
            _Name = name;
            GetMacAddress();
        }


        private void GetMacAddress()
        {
         
            foreach (NetworkInterface nic in NetworkInterface.GetAllNetworkInterfaces())
            {
                // PhysicalAddress.ToString yields hex digits with no separators, e.g.
                // 001122AABBCC. An adapter without a hardware address gives an empty string and is
                // skipped below.
                String MAC = nic.GetPhysicalAddress().ToString();

                if (MAC != "")
                {
                    foreach (UnicastIPAddressInformation ipadd in nic.GetIPProperties().UnicastAddresses)
                    {
                        // Only IPv4 addresses are kept. An adapter with two IPv4 addresses adds
                        // two entries sharing one MAC, and one with only IPv6 addresses adds none.
                        if (ipadd.Address.AddressFamily == AddressFamily.InterNetwork)
                        {
                            _Interface.Add(new NetwokrInterface(){ MAC = MAC, Ip = ipadd.Address.ToString() }  );
                        }
                    }
                }
            }
            

        }
    }


    /// <summary>
    /// A plain pair of MAC text and IPv4 address text, filled by DataMachine.
    /// </summary>
    public class NetwokrInterface
    {
        private String _MAC;
        private String _Ip;

        public string MAC
        {
            get { return _MAC; }
            set { _MAC = value; }
        }

        public string Ip
        {
            get { return _Ip; }
            set { _Ip = value; }
        }
    }

    public class Dedo
    {
        private string _IdDedo;
        private string _ImageDedo;


        public string IdDedo
        {
            get { return _IdDedo; }
            set { _IdDedo = value; }
        }


        public string ImageDedo
        {
            get { return _ImageDedo; }
            set { _ImageDedo = value; }
        }


        /// <summary>
        /// Stores both strings as given, with no checks for null or format.
        /// </summary>
        public Dedo(string iddedo, string imagendedobs64)
        {
            _IdDedo = iddedo;
            _ImageDedo = imagendedobs64;
        }
    }



    /// <summary>
    /// A plain holder of a numeric id and a name, with no validation on either.
    /// </summary>
    public class Device
    {

        private int _id;
        private string _nombre;


        public int Id
        {
            get { return _id; }
            set { _id = value; }
        }

        public string Nombre
        {
            get { return _nombre; }
            set { _nombre = value; }
        }

    }

}
