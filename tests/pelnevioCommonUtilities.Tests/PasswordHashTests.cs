/*
 * Tests EscalatingPasswordChecker with SpicyHashService. Match returns the index of the pepper
 * under which a stored hash matches, or -1 when none matches. A hash made under an older pepper
 * list still matches after a newer pepper is put in front of it. Secure copies a plain string into
 * a SecureString one character at a time.
 */
using System;
using System.Security;
using Xunit;

namespace pelnevio.Common.Utilities.Tests
{
    public class PasswordHashTests
    {
        private static SecureString Secure(string s)
        {
            var ss = new SecureString();
            foreach (var c in s) ss.AppendChar(c);
            return ss;
        }

        /// <summary>
        /// These are static, so every test in the class uses the same salt and peppers; their
        /// values change on each run.
        /// </summary>
        private static readonly Guid Salt = Guid.NewGuid();
        private static readonly Guid Current = Guid.NewGuid();
        private static readonly Guid Older = Guid.NewGuid();

        [Fact]
        public void PepperedHashMatchesTheRightPasswordOnly()
        {
            var hasher = new SpicyHashService();
            // Pepper order sets the indexes Match returns: Current is 0 and Older is 1.
            var checker = new EscalatingPasswordChecker(new EscalatingPasswordChecker.Config { Peppers = new[] { Current, Older } }, hasher);
            var saved = checker.MakeHash(hasher.GetHash(Secure("Sommer2024!"), Salt));

            Assert.Equal(0, checker.Match(saved, hasher.GetHash(Secure("Sommer2024!"), Salt)));
            Assert.Equal(-1, checker.Match(saved, hasher.GetHash(Secure("Sommer2024?"), Salt)));
            // The same password with a different salt fails as well, so the salt goes into the
            // hash.
            Assert.Equal(-1, checker.Match(saved, hasher.GetHash(Secure("Sommer2024!"), Guid.NewGuid())));
        }

        [Fact]
        public void HashMadeWithAnOlderPepperMatchesAtItsIndex()
        {
            var hasher = new SpicyHashService();
            var before = new EscalatingPasswordChecker(new EscalatingPasswordChecker.Config { Peppers = new[] { Older } }, hasher);
            var saved = before.MakeHash(hasher.GetHash(Secure("geheim"), Salt));

            var now = new EscalatingPasswordChecker(new EscalatingPasswordChecker.Config { Peppers = new[] { Current, Older } }, hasher);

            // Index 1 is where Older sits in the new list, which shows the hash was accepted
            // through the older pepper.
            Assert.Equal(1, now.Match(saved, hasher.GetHash(Secure("geheim"), Salt)));
        }
    }
}
