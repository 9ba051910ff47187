/*
 * Encrypts and decrypts UTF-8 text with AES-256 in 128-bit blocks, keyed by a Base64 string and
 * producing or reading Base64 ciphertext. cifrar and descifrar each settle the mode, build a
 * configured RijndaelManaged through GetAesManaged, and hand it to encrypt or decrypt, which run a
 * single TransformFinalBlock with PKCS7 padding.
 */
using System.Security.Cryptography;
using System.Text;

namespace co.gov.FENDANEX.Standalone.NET.Common.Utilities.Tools.Biometricos
{
    public class CifradoAes
    {
        private static RijndaelManaged GetAesManaged(byte[] secretKey, int cipherMode)
        {
            byte[] iv = new byte[16];
            byte[] key = new byte[32];
            // The key is fitted to exactly 32 bytes: a longer key keeps its first 32 bytes, and a
            // shorter one fills only the leading bytes.
            Array.Copy(secretKey, key, Math.Min(key.Length, secretKey.Length));

            return new RijndaelManaged
            {
                Mode = (CipherMode)cipherMode,
                Padding = PaddingMode.PKCS7,
                KeySize = 256,
                BlockSize = 128,
                Key = key,
                IV = iv
            };
        }
        private static byte[] encrypt(byte[] plainBytes, RijndaelManaged aesManaged)
        {
            return aesManaged.CreateEncryptor().TransformFinalBlock(plainBytes, 0, plainBytes.Length);
        }
        private static byte[] decrypt(byte[] encryptedData, RijndaelManaged aesManaged)
        {
            return aesManaged.CreateDecryptor().TransformFinalBlock(encryptedData, 0, encryptedData.Length);
        }

        /// <summary>
        /// Servicio para cifrar por simetria 
        /// </summary>
        /// <param name="plainText">Texto a cifrar</param>
        /// <param name="b64key">Llave</param>
        /// <param name="cipherMode">modo de cifrado(CBC, ECB)</param>
        /// <returns></returns>
        public string cifrar(string plainText, string b64key, int cipherMode)
        {
            // A mode of 0 becomes 1, which is CipherMode.CBC; a value of 2 would select ECB.
            if (cipherMode == 0)
            {
                cipherMode = 1; //CiofermodeCBC
            }
            byte[] txtArray = Encoding.UTF8.GetBytes(plainText);
            // ConvertUtils decodes the key through an ISO-8859-1 string, which maps each byte to
            // one character and back, so the bytes come out as decoded.
            byte[] keyBytes = ConvertUtils.stringToByte(ConvertUtils.decodeBase64(b64key));

            return Convert.ToBase64String(encrypt(txtArray, GetAesManaged(keyBytes, cipherMode)));
        }
        
        /// <summary>
        /// Servicio para descifrar
        /// </summary>
        /// <param name="encryptedText">Texto cifrado</param>
        /// <param name="b64key">llave.</param>
        /// <param name="cipherMode">modo de cifrado</param>
        /// <returns></returns>
        public string descifrar(string encryptedText, string b64key, int cipherMode)
        {
            if (cipherMode == 0)
            {
                cipherMode = 1; //CiofermodeCBC
            }
            byte[] encryptedBytes = Convert.FromBase64String(encryptedText);
            // Here the key goes straight through Convert.FromBase64String, without the
            // ConvertUtils repadding that cifrar applies.
            byte[] keyBytes = Convert.FromBase64String(b64key);
            return Encoding.UTF8.GetString(decrypt(encryptedBytes, GetAesManaged(keyBytes, cipherMode)));
        }
    }
}
