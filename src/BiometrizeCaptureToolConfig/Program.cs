/*
 * Writes a default device configuration file under C:\temp when none exists, then runs an
 * interactive enrollment loop. enrolar reads four device identifiers from the console and wraps
 * each in angle brackets to form one SecureString. It passes that SecureString to
 * SolicitantesTramites.Enrolar. ConvertToUnsecureString turns each returned SecureString back into
 * plain text so it can be printed. The other helpers convert between strings, Base64, byte arrays
 * and SecureString.
 */
using CaltaRen;
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;
using System.Windows.Forms;

namespace BiometrizeCaptureToolConfig
{
    class Program
    {
        static void Main(string[] args)
        {
            string path = @"C:\temp\";
            path += @"\config.config";
            // Defaults are written only when the file is missing. An existing file is left as it
            // is, and enrollment starts directly.
            if (!File.Exists(path))
            {
                MessageBox.Show("El archvio NO existe en: " + path);
                try
                {
                    // Create the file.

                    Console.WriteLine("creating config file");
                    // The lines are appended in order, so the file lists camera, signature pad,
                    // barcode port and the BiometrizePath setting, then three empty serial
                    // entries.
                    File.AppendAllText(path, "Camera: " + 0 + ",0;\r\n");
                    File.AppendAllText(path, "SignPad: 0;\r\n");
                    File.AppendAllText(path, "Barcode: COM1;\r\n");
                    // Unlike the other lines, this one has no label or trailing semicolon. It is
                    // the raw BiometrizePath value from the application configuration.
                    File.AppendAllText(path, System.Configuration.ConfigurationManager.AppSettings.Get("BiometrizePath") + "\r\n");
                    File.AppendAllText(path, "serial1: ;\r\n");
                    File.AppendAllText(path, "serial2: ;\r\n");
                    File.AppendAllText(path, "serial3: ;\r\n");
                }
                catch (Exception ex)
                {

                    // A write failure is only printed, and enrollment still runs afterwards.
                    Console.WriteLine(ex.ToString());
                }
            }

            enrolar();

        }
        private static void enrolar()
        {
            Console.WriteLine("lector de codigo de barras");
            string BC = System.Console.ReadLine();

            Console.WriteLine("pad de firma");
            string Firma = System.Console.ReadLine();

            Console.WriteLine("camara");
            string camara = System.Console.ReadLine();

            Console.WriteLine("lector de huella");
            string huella = System.Console.ReadLine();

            // Inputs COM3, 1, 0 and 2 give "<COM3><1><0><2>". An empty answer still keeps its
            // brackets as "<>".
            string _userPass = "<" + BC + "><" + Firma + "><" + camara + "><" + huella + ">";
            SecureString _Password = new SecureString();

            foreach (char c in _userPass)
            {
                _Password.AppendChar(c);
            }

            var c1 = new CaltaRen.SolicitantesTramites();
            // The loop has no exit. Each key press repeats the Enrolar call with the same
            // SecureString, so the process ends only when it is closed.
            while (true)
            {
                SecureString _Password2 = c1.Enrolar(_Password);
                var unsecure2 = ConvertToUnsecureString(_Password2);

                Console.WriteLine(unsecure2);
                Console.ReadKey();

            }

        }
        private static string ConvertToUnsecureString(SecureString securePassword)
        {
            if (securePassword == null)
                throw new ArgumentNullException("securePassword");

            IntPtr unmanagedString = IntPtr.Zero;
            try
            {
                // The finally block zeroes and frees this unmanaged copy even if building the
                // managed string throws.
                unmanagedString = Marshal.SecureStringToGlobalAllocUnicode(securePassword);
                return Marshal.PtrToStringUni(unmanagedString);
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(unmanagedString);
            }
        }

        private static string convertFromBase64(string base64)
        {
            // Throws FormatException when the input is not valid Base64.
            byte[] decbuff = Convert.FromBase64String(base64);
            base64 = System.Text.Encoding.UTF8.GetString(decbuff);
            return base64;
        }

        public static unsafe byte[] ToByteArray(SecureString secureString, Encoding encoding = null)
        {
            if (secureString == null)
                throw new ArgumentNullException("secureString");
            if (encoding == null)
                encoding = Encoding.UTF8;

            // The buffer is sized for the worst case. For UTF-8 and three characters,
            // GetMaxByteCount gives (3+1)*3 = 12 bytes, while "abc" writes only 3.
            int byteCount = encoding.GetMaxByteCount(secureString.Length);

            System.IntPtr inputPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(byteCount);
            System.IntPtr stringPtr = Marshal.SecureStringToBSTR(secureString);

            try
            {
                char* stringCharPtr = (char*)stringPtr.ToPointer();
                byte* inputBytePtr = (byte*)inputPtr.ToPointer();

                // Encodes straight from the BSTR copy into the unmanaged buffer, so no managed
                // string ever holds the text.
                int bytesWritten = encoding.GetBytes(stringCharPtr, secureString.Length, inputBytePtr, byteCount);

                // The number of bytes actually written is used below,
                // as it may differ from the maximum byte count.

                byte[] inputBytes = new byte[bytesWritten];

                for (int i = 0; i < bytesWritten; i++)
                {
                    inputBytes[i] = *inputBytePtr;
                    inputBytePtr++;
                }

                return inputBytes;
            }
            finally
            {
                System.Runtime.InteropServices.Marshal.FreeHGlobal(inputPtr);
                Marshal.ZeroFreeBSTR(stringPtr);
            }
        }
        private static SecureString GetSecureString(string unsecure)
        {
            SecureString secString = new SecureString();

            foreach (char c in unsecure)
            {
                secString.AppendChar(c);
            }

            // Once MakeReadOnly has run, any further AppendChar call on the returned instance
            // throws InvalidOperationException.
            secString.MakeReadOnly();
            return secString;
        }

    }
}
