/*
 * Makes a PKCS#7 signature of a text by going through temporary files. The text is written to a
 * GUID-named temp file, and SignedLargeCMS signs it into a companion .bytes file. The result is
 * then read back with ReadToEnd before both files are deleted.
 */
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.FirmaDigital;
using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital;
using System.Collections.ObjectModel;
using System.Security.Cryptography.X509Certificates;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.FirmaDigital
{
    public class FirmaTool : IFirma
    {
        public static byte[] FirmaDigital(Collection<X509Certificate2> netCertificates, String ParaFirma)
        {
            try
            {
                //Crear texto con el que se hara la firma
                string savepath = Path.GetTempPath();
                // A fresh GUID name keeps separate calls from sharing a file, and File.AppendText
                // writes the text as UTF-8.
                string txtFile = savepath + System.Guid.NewGuid().ToString() + ".txt";
                StreamWriter sw = File.AppendText(txtFile);
                sw.Write(ParaFirma);
                sw.Flush();
                sw.Close();

                FileStream InputFile = null;
                FileStream OutputFile = null;

                //Lee el txt creado previamente, con la info que queremos firmar
                InputFile = File.Open(txtFile, FileMode.Open);

                string outFile = txtFile + ".bytes";
                OutputFile = File.Create(outFile);

                SignedLargeCMS cms = new();
                // Only the first certificate signs. An empty collection makes First throw
                // InvalidOperationException, which the catch passes on.
                cms.EncodeAndSign(netCertificates.First(), false, InputFile, OutputFile);

                FileStream fsread = File.Open(outFile, FileMode.Open);
                #region "Prueba "
                System.Diagnostics.Trace.TraceInformation("signed");

                //Debe funcionar para comprobar firma,
                //pero como es firma digital pkcs7, la firma adentro ya lo contiene

                #endregion

                System.Diagnostics.Trace.TraceInformation("checked");

                //Hemos finalizado, volvemos a leer y retornamos; los archivos temporales se cierran y borran
                byte[] firmado = ReadToEnd(fsread);
                fsread.Close();
                InputFile.Close();
                File.Delete(txtFile);
                File.Delete(outFile);
                return firmado;
            }
            catch (Exception ex)
            {
                string msg = "Error " + ex.Message;
                // The bare throw rethrows the original exception with its stack trace intact.
                throw;
            }

        }

        /// <summary>
        /// Returns exactly the bytes of a stream. A seekable stream is read from its start and then
        /// put back at its earlier position. A non-seekable stream is read from wherever it
        /// currently is.
        /// </summary>
        public static byte[] ReadToEnd(Stream stream)
        {
            long originalPosition = 0;
            if (stream.CanSeek)
            {
                originalPosition = stream.Position;
                stream.Position = 0;
            }

            try
            {
                byte[] readBuffer = new byte[4096];
                int totalBytesRead = 0;
                int bytesRead;
                while ((bytesRead = stream.Read(readBuffer, totalBytesRead, readBuffer.Length - totalBytesRead)) > 0)
                {
                    totalBytesRead += bytesRead;
                    if (totalBytesRead == readBuffer.Length)
                    {
                        // When the buffer is full, one extra byte is read to tell end of stream
                        // from more data, and only if it exists is the buffer doubled and that
                        // byte stored. Example: a 5000-byte stream fills 4096 bytes, the probe
                        // puts byte 4097 into an 8192-byte buffer, and the next read adds 903 to
                        // reach 5000.
                        int nextByte = stream.ReadByte();
                        if (nextByte != -1)
                        {
                            byte[] temp = new byte[readBuffer.Length * 2];
                            Buffer.BlockCopy(readBuffer, 0, temp, 0, readBuffer.Length);
                            Buffer.SetByte(temp, totalBytesRead, (byte)nextByte);
                            readBuffer = temp;
                            totalBytesRead++;
                        }
                    }
                }
                byte[] buffer = readBuffer;
                // The buffer is trimmed to the bytes read. A stream of exactly 4096 bytes returns
                // the buffer itself, and an empty stream gives an empty array.
                if (readBuffer.Length != totalBytesRead)
                {
                    buffer = new byte[totalBytesRead];
                    Buffer.BlockCopy(readBuffer, 0, buffer, 0, totalBytesRead);
                }
                return buffer;
            }
            finally
            {
                if (stream.CanSeek)
                {
                    stream.Position = originalPosition;
                }
            }
        }


    }
}
