using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital
{
    /// <summary>A CMS (PKCS #7) signed message of a file, made by System.Security.Cryptography.Pkcs.</summary>
    internal class SignedLargeCMS
    {
        /// <summary>
        /// Signs the data file's content with the certificate (its private key) and writes the
        /// encoded message to the encoded file, which is then closed. A detached message holds the
        /// signature only.
        /// </summary>
        public void EncodeAndSign(X509Certificate2 certificate, bool detached, FileStream dataFile, FileStream encodedFile)
        {
            byte[] content = new byte[dataFile.Length];
            dataFile.Position = 0;
            dataFile.ReadExactly(content);
            var message = new SignedCms(new ContentInfo(content), detached);
            message.ComputeSignature(new CmsSigner(SubjectIdentifierType.IssuerAndSerialNumber, certificate));
            byte[] encoded = message.Encode();
            encodedFile.Write(encoded, 0, encoded.Length);
            encodedFile.Flush();
            encodedFile.Close();
        }
    }
}
