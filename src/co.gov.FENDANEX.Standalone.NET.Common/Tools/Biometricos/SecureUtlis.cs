using co.gov.FENDANEX.Standalone.NET.Common.Utilities.Interfaces.Biometricos;
using System;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos
{
    /// <summary>
    /// DPAPI protection and SHA-1 hashing of files and assemblies.
    /// </summary>
    public class SecureUtlis : ISecureTool
    {
        /// <summary>
        /// Returns null for null or empty input. Output decrypts only for the same Windows user,
        /// because of the CurrentUser scope.
        /// </summary>
        public byte[] ConvertStringToProtectedData(string plainText)
        {
            if (string.IsNullOrEmpty(plainText))
            {
                return null;
            }

            // Convierte el string a un array de bytes
            byte[] plainTextBytes = Encoding.Unicode.GetBytes(plainText);

            // Introduccion de encriptacion opcional adicional.
            byte[] protectedData = ProtectedData.Protect(plainTextBytes, null, DataProtectionScope.CurrentUser);

            // Limpia el array de bytes sin encriptar (limpiando datos sencibles dentro de la memoria)
            Array.Clear(plainTextBytes, 0, plainTextBytes.Length);

            // The plaintext copy is zeroed before return so it stays in memory for less time.
            return protectedData;
        }

        /// <summary>
        /// Returns null for null or empty input. Unprotect throws when the data came from another
        /// user or has been altered.
        /// </summary>
        public string ConvertProtectedDataToString(byte[] protectedData)

        {
            if (protectedData == null || protectedData.Length == 0)
            {
                return null;
            }

            byte[] plainTextBytes =
                ProtectedData.Unprotect(protectedData, null, DataProtectionScope.CurrentUser);

            try
            {
                return Encoding.Unicode.GetString(plainTextBytes);
            }
            finally
            {
                // Zeroes the decrypted bytes even if decoding fails. The returned string itself
                // cannot be cleared.
                Array.Clear(plainTextBytes, 0, plainTextBytes.Length);
            }
        }

        /// <summary>
        /// Obtiene el hash del assembly de la clase enviada.
        /// </summary>
        /// <param name="type">Es la clase de la cual se requiere saber la condensacion.</param>
        /// <returns>Hash de la clase.</returns>
        public string getHashSHA1Assembly(Type type)
        {
            // Hashes the file the type's assembly was loaded from. FileShare.ReadWrite allows
            // opening it while it is in use.
            using (var stream = new FileStream(Assembly.GetAssembly(type).Location, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                using var sha1 = SHA1.Create();

                var result = new StringBuilder();
                // Left-pads each byte to two hex digits, so the result is always 40 uppercase
                // chars. For example, 0x0A gives "0A".
                foreach (var by in sha1.ComputeHash(stream))
                    result.Append($"{by:X1}".Length < 2 ? "0" + $"{by:X1}" : $"{by:X1}");

                return result.ToString();
            }
        }

        /// <summary>
        /// Hashes any file with SHA-1 as uppercase hex.
        /// </summary>
        public string GetFileHashSHA1(string filePath)
        {
            using (FileStream stream = new(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                // Crear un objeto SHA1
                using var sha1 = SHA1.Create();

                // Calcular el hash del archivo
                byte[] hashBytes = sha1.ComputeHash(stream);

                // Convertir los bytes del hash a una cadena hexadecimal
                StringBuilder hashBuilder = new();
                foreach (byte b in hashBytes)
                {
                    // X1 writes at least one digit per byte, so 0x0A gives "A". The length varies
                    // and can be under 40 chars.
                    hashBuilder.Append(b.ToString("X1"));
                }

                return hashBuilder.ToString();
            }
        }
    }
}
