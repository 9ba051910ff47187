/*
 * Exchanges data with a launching process through a file in the temp directory, named by the first
 * command-line argument. GetPreviewFromCommandLineArgs reads the encrypted text, deletes the file,
 * decrypts the text with Seguridad.DesEncriptar and deserializes it into a PreviewRequestEntity.
 * WriteAppResponse then writes the JSON response under the same name, so both methods rely on the
 * process arguments not changing between the two calls.
 */
using co.gov.FENDANEX.Standalone.NET.Common.DTO.Impresiones.WPF;
using System;
using System.IO;
using Newtonsoft.Json;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Impresiones
{
    public static class Util
    {
        public static PreviewRequestEntity GetPreviewFromCommandLineArgs()
        {
            // Index 1 is the first argument after the program path; if no argument is given, this
            // throws IndexOutOfRangeException.
            var fileName = Environment.GetCommandLineArgs()[1];
            var filePath = System.IO.Path.GetTempPath() + fileName;
            var encryptedRequestEntityStr = File.ReadAllText(filePath);

            //Call method to delete file
            File.Delete(filePath);

            return JsonConvert.DeserializeObject<PreviewRequestEntity>(Seguridad.DesEncriptar(encryptedRequestEntityStr));
        }
        public static void WriteAppResponse(PreviewResponseEntity launchAppResponseEntity)
        {
            var fileName = Environment.GetCommandLineArgs()[1];
            var filePath = System.IO.Path.GetTempPath() + fileName;

            //Delete file
            File.Delete(filePath);

            var writer = File.AppendText(filePath);

            writer.Write(JsonConvert.SerializeObject(launchAppResponseEntity));
            writer.Flush();
            writer.Close();
        }
        /// <summary>
        /// The input must be JSON that Json.NET can read as a byte array, normally a quoted Base64
        /// string.
        /// </summary>
        public static byte[] ConvertStringToBytesArray(string cadena)
        {
            return JsonConvert.DeserializeObject<byte[]>(cadena);
        }
    }
}
