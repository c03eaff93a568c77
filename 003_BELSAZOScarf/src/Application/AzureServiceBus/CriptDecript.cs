/*
 * Encrypts and decrypts strings with AES, carrying the result as Base64 text. Both methods derive
 * the same key and IV from the fixed EncryptionKey and the same salt bytes with
 * Rfc2898DeriveBytes, so only Decrypt with unchanged constants reads what Encrypt wrote. Clear
 * text is encoded as UTF-16 (Encoding.Unicode) on both sides.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace BELSAZO.Scarf.Application.AzureServiceBus
{
    public class CriptDecript
    {
        private const string EncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER";

        public static string Encrypt(string clearText)
        {
            byte[] initialVector = Encoding.ASCII.GetBytes("SALT_PLACEHOLDER");

            byte[] clearBytes = Encoding.Unicode.GetBytes(clearText);
            using (Aes encryptor = Aes.Create())
            {
                var rfc2898DeriveBytes = new Rfc2898DeriveBytes(EncryptionKey, initialVector);
                // Key takes the first 32 derived bytes and IV the next 16; swapping these calls or
                // changing their sizes derives values that no earlier Encrypt used.
                encryptor.Key = rfc2898DeriveBytes.GetBytes(32);
                encryptor.IV = rfc2898DeriveBytes.GetBytes(16);
                using (MemoryStream ms = new MemoryStream())
                {
                    using (CryptoStream cs = new CryptoStream(ms, encryptor.CreateEncryptor(), CryptoStreamMode.Write))
                    {
                        cs.Write(clearBytes, 0, clearBytes.Length);
                        // Closing flushes the final padded block into ms before ToArray; for
                        // example, 3 characters give 6 bytes, padded to 16, which makes 24 Base64
                        // characters.
                        cs.Close();
                    }
                    clearText = Convert.ToBase64String(ms.ToArray());
                }
            }
            return clearText;
        }

        public static string Decrypt(string cipherText)
        {
            byte[] initialVector = Encoding.ASCII.GetBytes("SALT_PLACEHOLDER");

            // A '+' in Base64 becomes a space after URL query decoding; this puts it back before
            // FromBase64String.
            cipherText = cipherText.Replace(" ", "+");
            byte[] cipherBytes = Convert.FromBase64String(cipherText);
            using (Aes encryptor = Aes.Create())
            {
                var rfc2898DeriveBytes = new Rfc2898DeriveBytes(EncryptionKey, initialVector);
                encryptor.Key = rfc2898DeriveBytes.GetBytes(32);
                encryptor.IV = rfc2898DeriveBytes.GetBytes(16);
                using (MemoryStream ms = new MemoryStream())
                {
                    using (CryptoStream cs = new CryptoStream(ms, encryptor.CreateDecryptor(), CryptoStreamMode.Write))
                    {
                        cs.Write(cipherBytes, 0, cipherBytes.Length);
                        cs.Close();
                    }
                    cipherText = Encoding.Unicode.GetString(ms.ToArray());
                }
            }
            return cipherText;
        }
    }
}
