// Replaces Effortless.Net.Encryption.Strings (the Effortless.Net.Encryption package is not
// served): the members 017's FileEncryption calls. Text is encrypted with AES (CBC, PKCS7) from
// System.Security.Cryptography and carried as Base64.
using System;
using System.Security.Cryptography;
using System.Text;

namespace Effortless.Net.Encryption
{
    public static class Strings
    {
        /// <summary>Encrypts the UTF-8 bytes of text with key and iv; the result is Base64.</summary>
        public static string Encrypt(string text, byte[] key, byte[] iv)
        {
            if (text == null) throw new ArgumentNullException(nameof(text));
            using (var aes = Aes.Create())
            using (var encryptor = aes.CreateEncryptor(key, iv))
            {
                var plain = Encoding.UTF8.GetBytes(text);
                return Convert.ToBase64String(encryptor.TransformFinalBlock(plain, 0, plain.Length));
            }
        }

        /// <summary>
        /// Decrypts Base64 text made by Encrypt. A wrong key or iv throws CryptographicException
        /// (or gives other text, when the padding happens to fit).
        /// </summary>
        public static string Decrypt(string text, byte[] key, byte[] iv)
        {
            if (text == null) throw new ArgumentNullException(nameof(text));
            using (var aes = Aes.Create())
            using (var decryptor = aes.CreateDecryptor(key, iv))
            {
                var cipher = Convert.FromBase64String(text);
                return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipher, 0, cipher.Length));
            }
        }

        /// <summary>A random salt of the given length, in Base64 characters.</summary>
        public static string CreateSalt(int length)
        {
            if (length <= 0) throw new ArgumentOutOfRangeException(nameof(length));
            var bytes = new byte[length];
            using (var rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(bytes);
            }
            return Convert.ToBase64String(bytes).Substring(0, length);
        }
    }
}
