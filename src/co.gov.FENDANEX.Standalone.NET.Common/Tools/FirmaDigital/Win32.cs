/*
 * Wraps the crypt32 calls that stream a file into an enveloped CMS message for recipients'
 * certificates, and that open such a message for decoding. Encoding builds the structures with
 * CreateEnvelopedEncodeInfo and CreateStreamInfo, opens the handle with OpenMessageToEncode and
 * feeds the file through ProcessMessage, while native code hands the output piece by piece to the
 * stream callback. A decoding handle from OpenMessageToDecode can be fed the same way, and
 * GetCerts, GetRecipientCerts, CheckEnvelopeAlg and Decrypt read its parameters through WithParam.
 * Recipients are looked up in the current user's personal store by serial number, and failed calls
 * surface as a Win32Exception naming the call.
 */
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.FirmaDigital
{
    /// <summary>
    /// The Windows crypto API (crypt32, advapi32) calls of the large CMS messages: streamed
    /// enveloping (encryption to recipients' certificates) and its decoding. Windows only.
    /// </summary>
    internal static class Win32
    {
        public const string szOID_RSA_DES_EDE3_CBC = "1.2.840.113549.3.7";
        private const string szOID_RSA_RC2CBC = "1.2.840.113549.3.2";
        /// <summary>
        /// Every message call passes both encoding types combined, 0x10001.
        /// </summary>
        private const int X509_ASN_ENCODING = 0x1, PKCS_7_ASN_ENCODING = 0x10000, ENCODING = X509_ASN_ENCODING | PKCS_7_ASN_ENCODING;
        private const int CMSG_ENVELOPED = 3, CMSG_CTRL_DECRYPT = 2;
        private const int CMSG_CERT_COUNT_PARAM = 11, CMSG_CERT_PARAM = 12, CMSG_ENVELOPE_ALGORITHM_PARAM = 15, CMSG_RECIPIENT_COUNT_PARAM = 17, CMSG_RECIPIENT_INFO_PARAM = 19;
        private const int CRYPT_ACQUIRE_CACHE_FLAG = 0x1;

        /// <summary>
        /// Native code calls this with each piece of output, with fFinal set on the last piece. The
        /// delegate must stay referenced while the message is open, because the marshalled function
        /// pointer does not keep it alive.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Winapi)]
        public delegate bool StreamOutputCallbackDelegate(IntPtr pvArg, IntPtr pbData, int cbData, bool fFinal);

        [StructLayout(LayoutKind.Sequential)]
        public struct CRYPTOAPI_BLOB
        {
            public int cbData;
            public IntPtr pbData;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct CRYPT_ALGORITHM_IDENTIFIER
        {
            [MarshalAs(UnmanagedType.LPStr)] public string pszObjId;
            public CRYPTOAPI_BLOB Parameters;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct CMSG_STREAM_INFO
        {
            public int cbContent;
            public StreamOutputCallbackDelegate pfnStreamOutput;
            public IntPtr pvArg;
        }

        /// <summary>
        /// Dispose frees only the pointer array, not the CERT_INFO it points to. Copies of this
        /// struct hold the same pointer, and zeroing it here changes only this copy, so the array
        /// is freed once by disposing a single copy.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct CMSG_ENVELOPED_ENCODE_INFO : IDisposable
        {
            public int cbSize;
            public IntPtr hCryptProv;
            public CRYPT_ALGORITHM_IDENTIFIER ContentEncryptionAlgorithm;
            public IntPtr pvEncryptionAuxInfo;
            public int cRecipients;
            public IntPtr rgpRecipients;

            public void Dispose()
            {
                if (rgpRecipients != IntPtr.Zero) Marshal.FreeHGlobal(rgpRecipients);
                rgpRecipients = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Mirrors the native certificate context, so an X509Certificate2.Handle can be read for
        /// pCertInfo. Field order and types must match the native layout.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct CERT_CONTEXT
        {
            public int dwCertEncodingType;
            public IntPtr pbCertEncoded;
            public int cbCertEncoded;
            public IntPtr pCertInfo;
            public IntPtr hCertStore;
        }

        // The start of CERT_INFO: version, serial number, signature algorithm, issuer.
        [StructLayout(LayoutKind.Sequential)]
        private struct CERT_INFO_HEAD
        {
            public int dwVersion;
            public CRYPTOAPI_BLOB SerialNumber;
            public CRYPT_ALGORITHM_IDENTIFIER SignatureAlgorithm;
            public CRYPTOAPI_BLOB Issuer;
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct CMSG_CTRL_DECRYPT_PARA
        {
            public int cbSize;
            public IntPtr hCryptProv;
            public int dwKeySpec;
            public int dwRecipientIndex;
        }

        [DllImport("advapi32.dll", SetLastError = true)]
        public static extern bool CryptReleaseContext(IntPtr hProv, int dwFlags);

        [DllImport("crypt32.dll", SetLastError = true)]
        public static extern bool CertFreeCertificateContext(IntPtr pCertContext);

        [DllImport("crypt32.dll", SetLastError = true)]
        public static extern bool CryptMsgClose(IntPtr hCryptMsg);

        [DllImport("crypt32.dll", SetLastError = true)]
        public static extern bool CertCloseStore(IntPtr hCertStore, int dwFlags);

        [DllImport("crypt32.dll", SetLastError = true)]
        private static extern IntPtr CryptMsgOpenToEncode(int dwMsgEncodingType, int dwFlags, int dwMsgType, ref CMSG_ENVELOPED_ENCODE_INFO pvMsgEncodeInfo, [MarshalAs(UnmanagedType.LPStr)] string? pszInnerContentObjID, ref CMSG_STREAM_INFO pStreamInfo);

        [DllImport("crypt32.dll", SetLastError = true)]
        private static extern IntPtr CryptMsgOpenToDecode(int dwMsgEncodingType, int dwFlags, int dwMsgType, IntPtr hCryptProv, IntPtr pRecipientInfo, ref CMSG_STREAM_INFO pStreamInfo);

        [DllImport("crypt32.dll", SetLastError = true)]
        private static extern bool CryptMsgUpdate(SafeMsgHandle hCryptMsg, byte[] pbData, int cbData, bool fFinal);

        [DllImport("crypt32.dll", SetLastError = true)]
        private static extern bool CryptMsgGetParam(SafeMsgHandle hCryptMsg, int dwParamType, int dwIndex, IntPtr pvData, ref int pcbData);

        [DllImport("crypt32.dll", SetLastError = true)]
        private static extern bool CryptMsgControl(SafeMsgHandle hCryptMsg, int dwFlags, int dwCtrlType, ref CMSG_CTRL_DECRYPT_PARA pvCtrlPara);

        [DllImport("crypt32.dll", SetLastError = true)]
        private static extern bool CryptAcquireCertificatePrivateKey(IntPtr pCert, int dwFlags, IntPtr pvReserved, out IntPtr phCryptProv, out int pdwKeySpec, out bool pfCallerFreeProv);

        /// <summary>
        /// Must be built right after the failing call. SetLastError on the imports keeps that
        /// call's code for GetLastWin32Error, and any interop call in between could replace it.
        /// </summary>
        private static Exception LastError(string call) => new Win32Exception(Marshal.GetLastWin32Error(), call + " failed");

        /// <summary>
        /// rgpRecipients points at each certificate's native CERT_INFO, which the X509Certificate2
        /// objects own, so the collection must outlive the opened message. Only the pointer array
        /// is allocated here.
        /// </summary>
        public static CMSG_ENVELOPED_ENCODE_INFO CreateEnvelopedEncodeInfo(X509Certificate2Collection recipients, string algorithm)
        {
            var info = new CMSG_ENVELOPED_ENCODE_INFO
            {
                ContentEncryptionAlgorithm = new CRYPT_ALGORITHM_IDENTIFIER { pszObjId = algorithm },
                cRecipients = recipients.Count,
                rgpRecipients = Marshal.AllocHGlobal(IntPtr.Size * recipients.Count),
            };
            // SizeOf measures the finished struct, so cbSize is set after the initializer.
            info.cbSize = Marshal.SizeOf(info);
            for (int i = 0; i < recipients.Count; i++)
            {
                var context = Marshal.PtrToStructure<CERT_CONTEXT>(recipients[i].Handle);
                Marshal.WriteIntPtr(info.rgpRecipients, i * IntPtr.Size, context.pCertInfo);
            }
            return info;
        }

        /// <summary>
        /// pvArg stays zero, so the callback gets no context pointer and must reach its output some
        /// other way, such as a captured variable.
        /// </summary>
        public static CMSG_STREAM_INFO CreateStreamInfo(int contentSize, StreamOutputCallbackDelegate callback)
        {
            return new CMSG_STREAM_INFO { cbContent = contentSize, pfnStreamOutput = callback, pvArg = IntPtr.Zero };
        }

        public static SafeMsgHandle OpenMessageToEncode(CMSG_ENVELOPED_ENCODE_INFO envelopedEncodeInfo, CMSG_STREAM_INFO streamInfo)
        {
            IntPtr message = CryptMsgOpenToEncode(ENCODING, 0, CMSG_ENVELOPED, ref envelopedEncodeInfo, null, ref streamInfo);
            return message == IntPtr.Zero ? throw LastError("CryptMsgOpenToEncode") : new SafeMsgHandle(message);
        }

        public static SafeMsgHandle OpenMessageToDecode(CMSG_STREAM_INFO streamInfo)
        {
            // Message type 0, no provider and no recipient info: the type comes from the data, and
            // decryption is requested later through Decrypt.
            IntPtr message = CryptMsgOpenToDecode(ENCODING, 0, 0, IntPtr.Zero, IntPtr.Zero, ref streamInfo);
            return message == IntPtr.Zero ? throw LastError("CryptMsgOpenToDecode") : new SafeMsgHandle(message);
        }

        /// <summary>Feeds the file to the message in blocks, the last one marked final.</summary>
        public static void ProcessMessage(SafeMsgHandle message, FileStream file)
        {
            // Rewinds the file and sends blocks of at most 1 MiB. A 2.5 MiB file goes as 1 MiB, 1
            // MiB, then a final 0.5 MiB. Because the loop is a do-while, an empty file still sends
            // one final update of 0 bytes.
            byte[] block = new byte[1024 * 1024];
            long left = file.Length;
            file.Position = 0;
            do
            {
                int read = file.Read(block, 0, (int)Math.Min(block.Length, left));
                left -= read;
                if (!CryptMsgUpdate(message, block, read, left <= 0)) throw LastError("CryptMsgUpdate");
            } while (left > 0);
        }

        // Reads a message parameter while its native buffer lives: pointers inside it stay valid in read.
        private static T WithParam<T>(SafeMsgHandle message, int type, int index, Func<IntPtr, int, T> read)
        {
            // The first call passes no buffer and only learns the size. The second fills a buffer
            // of that size, which is freed even when read throws.
            int size = 0;
            if (!CryptMsgGetParam(message, type, index, IntPtr.Zero, ref size)) throw LastError("CryptMsgGetParam");
            IntPtr buffer = Marshal.AllocHGlobal(size);
            try
            {
                if (!CryptMsgGetParam(message, type, index, buffer, ref size)) throw LastError("CryptMsgGetParam");
                return read(buffer, size);
            }
            finally { Marshal.FreeHGlobal(buffer); }
        }

        private static byte[] GetParam(SafeMsgHandle message, int type, int index) => WithParam(message, type, index, (buffer, size) =>
        {
            byte[] data = new byte[size];
            Marshal.Copy(buffer, data, 0, size);
            return data;
        });

        /// <summary>
        /// A count parameter is one 32-bit value, taken from the first four bytes of the copied
        /// buffer.
        /// </summary>
        private static int GetCount(SafeMsgHandle message, int type) => BitConverter.ToInt32(GetParam(message, type, 0), 0);

        public static X509Certificate2Collection GetCerts(SafeMsgHandle message)
        {
            var certificates = new X509Certificate2Collection();
            int count = GetCount(message, CMSG_CERT_COUNT_PARAM);
            // Certificates carried in the message are fetched by index, each as its encoded bytes.
            for (int i = 0; i < count; i++) certificates.Add(X509CertificateLoader.LoadCertificate(GetParam(message, CMSG_CERT_PARAM, i)));
            return certificates;
        }

        /// <summary>The certificates of the store that the message's recipient at the index names (issuer and serial number).</summary>
        private static X509Certificate2Collection GetRecipientCerts(SafeMsgHandle message, X509Store store, int index) =>
            WithParam(message, CMSG_RECIPIENT_INFO_PARAM, index, (buffer, _) =>
            {
                // CryptoAPI keeps the serial number little-endian, so it is reversed into the
                // big-endian hex that FindBySerialNumber takes. For example, blob bytes 01 02
                // become "0201".
                var head = Marshal.PtrToStructure<CERT_INFO_HEAD>(buffer);
                byte[] serial = new byte[head.SerialNumber.cbData];
                Marshal.Copy(head.SerialNumber.pbData, serial, 0, serial.Length);
                Array.Reverse(serial);
                // validOnly is false, so expired or untrusted certificates are returned too.
                return store.Certificates.Find(X509FindType.FindBySerialNumber, Convert.ToHexString(serial), false);
            });

        /// <summary>Each certificate of this user's store that a recipient of the message names, with the recipient's index in the message.</summary>
        private static IEnumerable<(int Index, X509Certificate2 Certificate)> Recipients(SafeMsgHandle message)
        {
            // The store opens when enumeration starts and closes when it ends or is abandoned, as
            // when Decrypt returns from inside its foreach.
            using var store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadOnly);
            int count = GetCount(message, CMSG_RECIPIENT_COUNT_PARAM);
            // A recipient may match no store certificate or several; each match is yielded with
            // that recipient's index.
            for (int i = 0; i < count; i++)
                foreach (X509Certificate2 certificate in GetRecipientCerts(message, store, i)) yield return (i, certificate);
        }

        /// <summary>The certificates of this user's store that the message's recipients name.</summary>
        public static X509Certificate2Collection GetRecipientCerts(SafeMsgHandle message) => new(Recipients(message).Select(r => r.Certificate).ToArray());

        public static void CheckEnvelopeAlg(SafeMsgHandle message)
        {
            // The OID string points into the parameter buffer, so PtrToStructure copies it to a
            // managed string inside WithParam.
            string? oid = WithParam(message, CMSG_ENVELOPE_ALGORITHM_PARAM, 0, (buffer, _) => Marshal.PtrToStructure<CRYPT_ALGORITHM_IDENTIFIER>(buffer).pszObjId);
            // Only the two named algorithms pass; any other OID, or a null one, throws.
            if (oid != szOID_RSA_DES_EDE3_CBC && oid != szOID_RSA_RC2CBC) throw new Exception("CheckEnvelopeAlg error: Unsupported algorithm " + oid);
        }

        /// <summary>Decrypts with the private key of the first recipient this user holds, named by its index in the message.</summary>
        public static void Decrypt(SafeMsgHandle message)
        {
            foreach (var (index, certificate) in Recipients(message))
            {
                if (!certificate.HasPrivateKey) continue;
                // A failure to get the key throws at once instead of trying a later recipient. The
                // provider-freeing flag is discarded, and the provider is not released here.
                if (!CryptAcquireCertificatePrivateKey(certificate.Handle, CRYPT_ACQUIRE_CACHE_FLAG, IntPtr.Zero, out IntPtr provider, out int keySpec, out _)) throw LastError("CryptAcquireCertificatePrivateKey");
                // dwRecipientIndex is the recipient's position in the message, not in the store,
                // which is why Recipients carries the index along.
                var para = new CMSG_CTRL_DECRYPT_PARA { hCryptProv = provider, dwKeySpec = keySpec, dwRecipientIndex = index };
                para.cbSize = Marshal.SizeOf(para);
                if (!CryptMsgControl(message, 0, CMSG_CTRL_DECRYPT, ref para)) throw LastError("CryptMsgControl");
                return;
            }
            // Reached when no recipient matches a store certificate, or when none of the matches
            // has a private key.
            throw new Exception("Decrypt error: No recipient certificate with a private key");
        }
    }
}
