/*
 * Checks a salted hash against a saved one by peppering it with each configured GUID in list order
 * through the hash service. New hashes always use the first pepper.
 */
using System;
using System.Collections.Generic;

namespace pelnevio.Common.Utilities
{
    public class EscalatingPasswordChecker : IPasswordChecker
    {
        public class Config
        {
            public IEnumerable<Guid> Peppers;
        }

        private List<Guid> _Peppers;
        private IHashService _Hasher;

        public IHashService Hasher
        {
            get
            {
                return _Hasher;
            }
        }

        public EscalatingPasswordChecker(Config config, IHashService hasher)
        {
            // The peppers are copied into a list in their given order, which decides both the
            // match order and the pepper MakeHash uses.
            _Peppers = new List<Guid>(config.Peppers);
            _Hasher = hasher;
        }

        /// <summary>
        /// Returns the index of the first pepper that reproduces savedHash, or -1. With peppers [A,
        /// B] and a hash saved with B, the result is 1, so it differs from what MakeHash gives now.
        /// </summary>
        public int Match(string savedHash, string saltedHash)
        {
            var i = 0;
            foreach (var pepper in _Peppers)
            {
                if (savedHash == _Hasher.ApplyPepper(saltedHash, pepper))
                {
                    return i;
                }
                i += 1;
            }
            return -1;
        }

        public string MakeHash(string saltedHash)
        {
            // At least one pepper is required; an empty list makes this index throw.
            return _Hasher.ApplyPepper(saltedHash, _Peppers[0]);
        }
    }
}
