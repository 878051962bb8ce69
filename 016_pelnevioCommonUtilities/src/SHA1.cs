/*
 * Computes a SHA-1 digest as uppercase hex from a SecureString, a string or bytes. The string
 * overloads encode to bytes and call the byte overload. The SecureString path copies the secret to
 * an unmanaged buffer, encodes it and hashes it. It then zeroes the byte copy and frees the
 * buffer, and wraps any failure in a SecurityException.
 */
using System;
using System.Security;
using System.Runtime.InteropServices;
using System.Text;

namespace pelnevio.Common.Utilities
{
    public static class SHA1
    {
        public static string Hash(SecureString plain, Encoding encoding = null)
        {
            var valueptr = IntPtr.Zero;
            byte[] bytes = null;
            // A null encoding means UTF-8, matching the string overload.
            encoding = encoding ?? Encoding.UTF8;
            GCHandle bytesHandle = GCHandle.Alloc(bytes, GCHandleType.Pinned);
            try
            {
                valueptr = Marshal.SecureStringToGlobalAllocUnicode(plain);
                bytes = encoding.GetBytes(Marshal.PtrToStringUni(valueptr));
                return Hash(bytes);
            }
            catch (Exception e)
            {
                throw new SecurityException("Error while handling SecureString", e);
            }
            finally
            {
                // bytes is still null if the failure came before encoding, so there is nothing to
                // clear.
                if (bytes != null)
                {
                    for (var i = 0; i < bytes.Length; i++)
                    {
                        bytes[i] = 0; // clear byte array
                    }
                }

                bytesHandle.Free();
                if (valueptr != IntPtr.Zero)
                {
                    // This zeroes the unmanaged copy before freeing it; it is skipped when the
                    // conversion never allocated one.
                    Marshal.ZeroFreeGlobalAllocUnicode(valueptr);
                }
            }
        }

        public static string Hash(string plain)
        {
            return Hash(Encoding.UTF8.GetBytes(plain));
        }

        public static string Hash(byte[] plain)
        {
            using (var mySha1 = System.Security.Cryptography.SHA1.Create())
            {
                byte[] hash = mySha1.ComputeHash(plain);
                StringBuilder strBuilder = new StringBuilder();
                foreach (byte byt in hash)
                {
                    // "X2" gives two uppercase hex digits per byte, so the 20-byte digest becomes
                    // 40 characters; byte 10 becomes "0A".
                    strBuilder.Append(byt.ToString("X2"));
                }
                return strBuilder.ToString();
            }
        }
    }
}
