/*
 * Hashes a SecureString together with a salt, and can fold a pepper GUID into an existing hash.
 * GetHash merges the salt with a fixed instance GUID and passes the result to Process. Process
 * copies the secret out of the SecureString, appends the salt bytes, hands the buffer to a
 * function, and zeroes the copies it made.
 */
using System;
using System.Security;
using System.Text;
using System.Runtime.InteropServices;

namespace pelnevio.Common.Utilities
{
    public class SpicyHashService : IHashService
    {
        Guid _Chili;

        public SpicyHashService()
        {
            _Chili = new Guid("00000000-0000-0000-0000-000000000000");
        }
        /// <summary>
        /// The hash text is turned into bytes with Helpers.SHA256ToByteArray and XORed with the
        /// pepper's 16 bytes. The result is turned back into text with Helpers.ByteArrayToSHA256.
        /// </summary>
        public string ApplyPepper(string sourceHash, Guid pepper)
        {
            return Helpers.ByteArrayToSHA256(Helpers.XORByteArray(Helpers.SHA256ToByteArray(sourceHash), pepper.ToByteArray()));
        }

        /// <summary>
        /// The caller's salt goes through Helpers.MergeGuids together with _Chili before it is
        /// appended to the secret.
        /// </summary>
        public string GetHash(SecureString source, Guid salt)
        {
            return Process(source, Helpers.MergeGuids(salt, _Chili), Helpers.ByteArrayToSHA256);
        }

        /// <summary>
        /// The buffer is the encoded secret followed by the salt's 16 bytes. A three-character
        /// ASCII secret in UTF-8 gives a 19-byte buffer.
        /// </summary>
        T Process<T>(SecureString src, Guid salt, Func<byte[], T> func, Encoding encoding=null)
        {
            T ret = default(T);
            IntPtr unmanagedString = IntPtr.Zero;
            byte[] sourceBytes= null;
            byte[] saltBytes = null;
            encoding = encoding ?? Encoding.UTF8;
            GCHandle pin = GCHandle.Alloc(sourceBytes, GCHandleType.Pinned);
            try
            {
                unmanagedString = Marshal.SecureStringToGlobalAllocUnicode(src);
                sourceBytes = encoding.GetBytes(Marshal.PtrToStringUni(unmanagedString));
                saltBytes = salt.ToByteArray();
                var srclength = sourceBytes.Length;
                var plainBytes = sourceBytes;
                // Array.Resize copies into a new, longer array, and plainBytes still refers to the
                // old one, so the old array is cleared here. The new buffer is zeroed in the
                // finally block.
                Array.Resize(ref sourceBytes, sourceBytes.Length+saltBytes.Length);
                Array.Clear(plainBytes, 0, plainBytes.Length);
                saltBytes.CopyTo(sourceBytes, srclength);
                ret = func(sourceBytes);

            }
            catch (Exception ex)
            {
                // Any failure, including one from func, surfaces as a SecurityException with the
                // original exception inside.
                throw new SecurityException("Error while handling SecureString", ex);
            }
            finally
            {
                // Wiping happens whether func succeeds or throws, and the unmanaged copy is zeroed
                // and freed by ZeroFreeGlobalAllocUnicode.
                if (sourceBytes != null)
                {
                    for (int i = 0; i <= sourceBytes.Length - 1; i++)
                    {
                        sourceBytes[i] = 0;
                    }
                }
                pin.Free();
                if (!unmanagedString.Equals(IntPtr.Zero))
                {
                    Marshal.ZeroFreeGlobalAllocUnicode(unmanagedString);
                }
            }
            return ret;
        }
    }
}
