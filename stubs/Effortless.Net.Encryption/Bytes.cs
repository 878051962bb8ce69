// Replaces Effortless.Net.Encryption.Bytes (the Effortless.Net.Encryption package is not served):
// the members 017's FileEncryption calls. Keys are derived with PBKDF2 (Rfc2898DeriveBytes), IVs
// are random, both from System.Security.Cryptography.
using System;
using System.Security.Cryptography;
using System.Text;

namespace Effortless.Net.Encryption
{
    public static class Bytes
    {
        /// <summary>Key length in bits.</summary>
        public enum KeySize
        {
            Size128 = 128,
            Size192 = 192,
            Size256 = 256
        }

        /// <summary>
        /// Derives a key of the given size from password and salt (PBKDF2 with HMAC-SHA1 and
        /// iterationCount rounds): the same inputs always give the same key.
        /// </summary>
        public static byte[] GenerateKey(string password, string salt, KeySize keySize, int iterationCount)
        {
            if (password == null) throw new ArgumentNullException(nameof(password));
            if (salt == null) throw new ArgumentNullException(nameof(salt));
            using (var derive = new Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(password), Encoding.UTF8.GetBytes(salt), iterationCount))
            {
                return derive.GetBytes((int)keySize / 8);
            }
        }

        /// <summary>A random 16-byte initialisation vector for AES.</summary>
        public static byte[] GenerateIV()
        {
            var iv = new byte[16];
            using (var rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(iv);
            }
            return iv;
        }
    }
}
