using System.Text;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos
{
    public static class ConvertUtils
    {
        /// <summary>
        /// Decodifica un texto en base64
        /// </summary>
        /// <param name="encodedString">Texto a decodificar</param>
        /// <returns>Texto decodificado</returns>
        public static string decodeBase64(string encodedString)
        {
            byte[] decodedStringByte = Convert.FromBase64String(Repad(encodedString).Replace("\\n", ""));
            return Encoding.GetEncoding("ISO-8859-1").GetString(decodedStringByte);
        }

        /// <summary>
        /// Enconde un texto en base64
        /// </summary>
        /// <param name="plainString">Texto a codificar</param>
        /// <returns>Texto codificado</returns>
        public static string encodeBase64(string plainString)
        {
            return Convert.ToBase64String(Encoding.GetEncoding("ISO-8859-1").GetBytes(plainString));
        }

        /// <summary>
        /// Convierte un string a un array de bytes.
        /// </summary>
        /// <param name="cadena"></param>
        /// <returns></returns>
        public static byte[] stringToByte(string cadena)
        {
            return Encoding.GetEncoding("ISO-8859-1").GetBytes(cadena);
        }
        /// <summary>
        /// Re adapta un texto en base64
        /// </summary>
        /// <param name="base64">Texto en base64</param>
        /// <returns>Texto en base64 re adaptado</returns>
        private static string Repad(string base64)
        {
            var len = base64.Length;

            // Only fix the padding if we see an invalid length and the last
            // character is an equals sign.
            if (len % 4 == 1 && base64[len - 1] == '=')
            {
                return base64.Substring(0, len - 1);
            }

            return base64;
        }
    }
}
