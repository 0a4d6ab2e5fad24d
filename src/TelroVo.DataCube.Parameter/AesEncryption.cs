using System;
using System.Data;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace TelroVo.DataCube.Parameter
{
    /// <summary>
    /// Hilfsklasse zur Ver- und Entschlüsselung mittels AES (Advanced Encryption Standard).
    /// </summary>
    public static class AesEncryption
    {
        // Schlüsselkomponenten
        private static readonly byte[] Key = Encoding.UTF8.GetBytes("PLACEHOLDER_AES_KEY_32_BYTES_XXX");
        private static readonly byte[] IV = Encoding.UTF8.GetBytes("16ByteInitVector");
        /// <summary>
        /// Verschlüsselt einen gegebenen Klartext unter Verwendung von AES.
        /// </summary>
        /// <param name="plainText">Der zu verschlüsselnde Klartext.</param>
        /// <returns>Die base64-kodierte verschlüsselte Zeichenfolge.</returns>
        public static string Encrypt(string plainText)
        {
            using (Aes aes = Aes.Create())
            {
                aes.Key = Key;
                aes.IV = IV;
                using (MemoryStream memStream = new MemoryStream())
                {
                    using (CryptoStream cryptoStream = new CryptoStream(memStream, aes.CreateEncryptor(), CryptoStreamMode.Write))
                    {
                        using (StreamWriter writer = new StreamWriter(cryptoStream))
                        {
                            writer.Write(plainText);
                        }
                    }
                    return Convert.ToBase64String(memStream.ToArray());
                }
            }
        }

        /// <summary>
        /// Entschlüsselt einen gegebenen verschlüsselten Text unter Verwendung von AES.
        /// </summary>
        /// <param name="cipherText">Der base64-kodierte verschlüsselte Text.</param>
        /// <returns>Der entschlüsselte Klartext.</returns>
        public static string Decrypt(string cipherText)
        {
            byte[] cipherBytes = Convert.FromBase64String(cipherText);
            using (Aes aes = Aes.Create())
            {
                aes.Key = Key;
                aes.IV = IV;
                using (MemoryStream memStream = new MemoryStream(cipherBytes))
                {
                    using (CryptoStream cryptoStream = new CryptoStream(memStream, aes.CreateDecryptor(), CryptoStreamMode.Read))
                    {
                        using (StreamReader reader = new StreamReader(cryptoStream))
                        {
                            return reader.ReadToEnd();
                        }
                    }
                }
            }
        }

    }
}
