namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital
{
    using System;
    using System.Runtime.InteropServices;
    using System.Security.Cryptography.X509Certificates;
    using System.IO;
    using co.gov.FENDANEX.Standalone.NET.Common.Utilities.FirmaDigital;

    /// <summary>
    ///     EnvelopedLargeCMS Class
    /// </summary>
    internal class EnvelopedLargeCMS : IDisposable
    {
        private SafeMsgHandle m_hMsg;
        private FileStream m_callbackFile;

        /// <summary>
        /// Certificates collection
        /// </summary>
        public X509Certificate2Collection Certificates
        {
            get
            {
                return Win32.GetCerts(m_hMsg);
            }
        }

        /// <summary>
        /// Recipient certificates collection
        /// </summary>
        public X509Certificate2Collection Recipients
        {
            get
            {
                return Win32.GetRecipientCerts(m_hMsg);
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public EnvelopedLargeCMS()
        {
            m_hMsg = SafeMsgHandle.Null;
            m_callbackFile = null;
        }

        /// <summary>
        /// Stream callback
        /// </summary>
        /// <returns>true if successful</returns>
        private bool StreamOutputCallback(IntPtr pvArg,
            IntPtr pbData, int cbData, bool fFinal)
        {
            if (pbData.Equals(IntPtr.Zero) || cbData == 0)
            {
                return true;
            }

            if (m_callbackFile == null)
            {
                return true;
            }

            byte[] data = new byte[cbData];
            Marshal.Copy(pbData, data, 0, cbData);
            m_callbackFile.Write(data, 0, cbData);
            if (fFinal != false)
            {
                m_callbackFile.Flush();
                m_callbackFile.Close();
                m_callbackFile = null;
            }
            return true;
        }

        /// <summary>
        /// Encrypt and encode a byte[]
        /// </summary>
        /// <param name="recipients">Recipients certificates</param>
        /// <param name="algorithm">Algorithm to apply</param>
        /// <param name="dataFile">Data file stream to process</param>
        /// <param name="encodedFile">Encoded file stream</param>
        public void EncryptAndEncode(
            X509Certificate2Collection recipients,
            string algorithm,
            FileStream dataFile,
            FileStream encodedFile)
        {
            // Encoding and streaming control structures.  This memory
            // is maintained until we call CryptMsgClose below.
            Win32.CMSG_ENVELOPED_ENCODE_INFO envelopedEncodeInfo = new();
            Win32.CMSG_STREAM_INFO streamInfo = new();
            try
            {
                // Check input
                if (dataFile == null)
                {
                    throw new
                        Exception("EncryptAndEncode error: Missing data file stream");
                }
                if (encodedFile == null)
                {
                    throw new
                        Exception("EncryptAndEncode error: Missing encoded file stream");
                }
                if (algorithm != "1.2.840.113549.3.4" &&
                    algorithm != Win32.szOID_RSA_DES_EDE3_CBC)
                {
                    throw new
                        Exception("EncryptAndEncode error: Unsupported algorithm");
                }

                // Gather the certificates and the stream callback stuff
                // together to get ready for the encode operation.
                m_callbackFile = encodedFile;
                envelopedEncodeInfo = Win32.CreateEnvelopedEncodeInfo(recipients,
                    Win32.szOID_RSA_DES_EDE3_CBC);
                streamInfo = Win32.CreateStreamInfo(
                    (int)dataFile.Length,
                    new Win32.StreamOutputCallbackDelegate(StreamOutputCallback));

                // Open the message to be encoded. 
                m_hMsg = Win32.OpenMessageToEncode(
                    envelopedEncodeInfo,
                    streamInfo);

                // Read the message file and pass the data through the
                // encoder.  The callback will be called as the encoding
                // is performed.
                Win32.ProcessMessage(m_hMsg, dataFile);
            }

            finally
            {
                GC.KeepAlive(streamInfo.pfnStreamOutput);
                envelopedEncodeInfo.Dispose();
            }
        }

        /// <summary>
        /// Decode and decrypt a byte[]
        /// </summary>
        /// <param name="encodedFile">Encoded file stream</param>
        /// <param name="decodedFile">Decoded file stream</param>
        public void DecodeAndDecrypt(
            FileStream encodedFile,
            FileStream decodedFile)
        {
            // Encoding and streaming control structures. We can't dispose of
            // this memory until this message is closed.  Normally we would
            // do that manually, but we're doing this on the finalizer so
            // that the memory is always cleaned up correctly.
            Win32.CMSG_STREAM_INFO streamInfo = new();

            // Check input
            if (encodedFile == null)
            {
                throw new
                    Exception("DecodeAndDecrypt error: Missing encoded file stream");
            }
            if (decodedFile == null)
            {
                throw new
                    Exception("DecodeAndDecrypt error: Missing decoded file stream");
            }

            // Prepare for the decoding operation
            m_callbackFile = decodedFile;
            streamInfo = Win32.CreateStreamInfo(
                (int)encodedFile.Length,
                new Win32.StreamOutputCallbackDelegate(StreamOutputCallback));

            // Open the message to be decoded
            m_hMsg = Win32.OpenMessageToDecode(streamInfo);

            // Read the encoded file into the decoder.  The callback will be used
            // to pass decoded data back into the decodedFile file stream.
            Win32.ProcessMessage(m_hMsg, encodedFile);

            // Make sure the message can be decrypted with our 3DES support
            Win32.CheckEnvelopeAlg(m_hMsg);

            // Decrypt the message.
            Win32.Decrypt(m_hMsg);

            // The callback is called until here.
            GC.KeepAlive(streamInfo.pfnStreamOutput);
        }

        /// <summary>
        /// Dispose the object
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Free up the resources we are using
        /// </summary>
        /// <param name="disposing">True if managed resources should be disposed</param>
        protected virtual void Dispose(bool disposing)
        {
            // Clean up any unmanaged ressources
            m_hMsg.Dispose();
        }

        /// <summary>
        /// Finalize the object
        /// </summary>
        ~EnvelopedLargeCMS()
        {
            Dispose(false);
        }

    }
}
