/*
 * Tamper-evident sealing for serializable models: Seal stamps the current UTC seconds and stores a
 * 64-character seal, a random 32-hex pepper followed by an MD5 over the subclass's _GetHash
 * string, the timestamp and that pepper. Assert later splits the seal back into pepper and hash,
 * recomputes, and throws HashException on mismatch, so any change to hashed state or TimeStamp
 * after sealing is detected. Seal must therefore run after the object's state is final. HashSeal
 * and TimeStamp are public, so they travel with the serialized object. The static MD5Hash helpers
 * do the hashing, mapping null or empty inputs to the text null before salting.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using pelnevio.Common.Logging;
using Microsoft.VisualBasic;
using NLog;
using pelnevio.Common.Utilities.My;

namespace pelnevio.Common.Utilities
{
    [Serializable]
    public abstract class Sealable : UniqueModelBase
    {
        private readonly bool _GracePeriod;
        private string _HashSeal;
        private static readonly LogService log = new LogService(LogManager.GetCurrentClassLogger());
        private string _TimeStamp;

        private static readonly string Salt = "SEALABLE_SALT_PLACEHOLDER";

        protected Sealable()
        {
            _GracePeriod = true;
        }

        /// <summary>
        /// Serialized as an XML comment carrying the disclaimer resource; the setter ignores input,
        /// so deserialization discards whatever comment was read.
        /// </summary>
        [XmlAnyElement("VersionComment")]
        public XmlComment VersionComment
        {
            get
            {
                var xmlDoc = new XmlDocument();
                return xmlDoc.CreateComment(My.Resources.Information.ConfigFileDisclaimer);
            }
            set { }
        }

        public void Seal()
        {
            int UTCTimeStamp;
            UTCTimeStamp = Helpers.CurrentUTCSeconds();
            TimeStamp = UTCTimeStamp.ToString();
            HashSeal = MakeSeal();
            log.Trace("Sealed with {0}", () => new object[] { HashSeal });
        }

        public void Assert()
        {
            try
            {
                // The seal is pepper then hash, 32 hex chars each; a null or too-short HashSeal
                // throws here and is rewrapped below as HashException.
                var Pepper = HashSeal.Substring(0, 32);
                var HashAsserted = HashSeal.Substring(32, 32);
                if (string.Compare(ComputeHash(Pepper), HashAsserted, false) != 0)
                    throw new HashException();
            }
            catch (HashException ex)
            {
                log.Warn(ex, "HashException");
                throw ex;
            }
            catch (Exception ex)
            {
                throw new HashException(ex);
            }
        }

        private string MakeSeal()
        {
            string Pepper, HashOfPepper;
            var G = Guid.NewGuid();
            // Format N gives 32 hex digits with no hyphens, matching the fixed split in Assert.
            Pepper = G.ToString("N");
            HashOfPepper = ComputeHash(Pepper);
            return Pepper + HashOfPepper;
        }

        private string ComputeHash(string pepper)
        {
            var Concatenation = _GetHash();
            // Three arguments select the params overload, so for example the state string, a
            // timestamp such as 1700 and the pepper are joined into one string, then salted and
            // hashed.
            return MD5Hash(Concatenation, TimeStamp, pepper);
        }

        public abstract string _GetHash();

        public string HashSeal
        {
            get { return _HashSeal; }
            set { _HashSeal = value; }
        }

        public string TimeStamp
        {
            get { return _TimeStamp; }
            set { _TimeStamp = value; }
        }

        public static string MD5Hash(string from)
        {
            using (var md = MD5.Create())
            {
                var result = md.ComputeHash(Encoding.UTF8.GetBytes(from + Salt));

                var strBuilder = new StringBuilder();
                var loopTo = result.Length - 1;
                for (var i = 0; i <= loopTo; i++)
                    strBuilder.Append(result[i].ToString("x2"));
                return strBuilder.ToString();
            }
        }

        protected static string MD5HashMultiple(IEnumerable objects)
        {
            var Concatenated = new StringBuilder();
            // Null and empty items both become null, so {"a", null, ""} concatenates to anullnull;
            // items are joined with no separator.
            foreach (var obj in objects)
                if (obj == null || string.Compare(obj.ToString(), "", false) == 0)
                    Concatenated.Append("null");
                else
                    Concatenated.Append(obj.ToString());
            return MD5Hash(Concatenated.ToString());
        }

        public static string MD5Hash(params object[] objects)
        {
            return MD5HashMultiple(objects);
        }

        #region Nested type: HashException

        public class HashException : Exception
        {
            public HashException() : base("Sealable object was manipulated externally")
            {
            }

            public HashException(Exception innerException) : base(
                "Exception was raised while asserting sealable object", innerException)
            {
            }

            public HashException(string expectedHash, string acutalHash) : base(
                string.Format("Sealable object was manipulated externally, expected {0}, was {1}", expectedHash,
                    acutalHash))
            {
            }
        }

        #endregion
    }
}
