/*
 * Turns strings into Base64 AES ciphertext and back, using one Key and IV shared by both methods;
 * Decrypt only restores text produced with the same pair.
 */
namespace TelroVo.DataCube.Parameter
{
    using System;
    using System.IO;
    using System.Security.Cryptography;
    using System.Text;

    public static class AesEncryption
    {
        /// <summary>
        /// Encrypt and Decrypt both read these arrays, so changing either one makes every value
        /// encrypted earlier undecryptable.
        /// </summary>
        private static readonly byte[] Key       = Encoding.UTF8.GetBytes("PLACEHOLDER_32_BYTE_AES_KEY_0000"); // 32 Byte = 256 Bit
        private static readonly byte[] IV        = Encoding.UTF8.GetBytes("16ByteInitVector"); // 16 Byte (128 Bit) für AES-SinitialVector CBC

        public static string Encrypt(string plainText)
        {
            using (var aes = Aes.Create())
            {
                aes.Key = Key;
                aes.IV = IV;

                using (var memoryStream = new MemoryStream())
                using (var cryptoStream = new CryptoStream(memoryStream, aes.CreateEncryptor(), CryptoStreamMode.Write))
                using (var streamWriter = new StreamWriter(cryptoStream))
                {
                    streamWriter.Write(plainText);
                    streamWriter.Flush();
                    // FlushFinalBlock writes the padded last block into memoryStream before
                    // ToArray runs; without it the returned Base64 would miss the final block.
                    cryptoStream.FlushFinalBlock();
                    return Convert.ToBase64String(memoryStream.ToArray());
                }
            }
        }

        public static string Decrypt(string cipherText)
        {
            // Throws FormatException when cipherText is not valid Base64; data from another key or
            // IV typically fails with a CryptographicException during ReadToEnd.
            var buffer = Convert.FromBase64String(cipherText);

            using (var aes = Aes.Create())
            {
                aes.Key = Key;
                aes.IV = IV;

                using (var memoryStream = new MemoryStream(buffer))
                using (var cryptoStream = new CryptoStream(memoryStream, aes.CreateDecryptor(), CryptoStreamMode.Read))
                using (var streamReader = new StreamReader(cryptoStream))
                {
                    return streamReader.ReadToEnd();
                }
            }
        }
    }
}
