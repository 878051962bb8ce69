// Plain stand-in for Authy.Net (Authy.Net.AuthyClient, VerifyTokenResult, AuthyStatus; the Authy
// two-factor service and its client are not served): the members 014 calls. It checks a token as
// a time-based one-time password (RFC 6238: HMAC-SHA1, 30 s steps, 6 or 7 digits, one step of
// clock drift either way) against the user's secret (Base32) from the JSON object
// {"user id": "SECRET", ...} in the file named by the environment variable AUTHY_USERS, else
// authy-users.json beside the program. Unknown users and wrong tokens are refused.
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using Newtonsoft.Json;

namespace Authy.Net
{
    public enum AuthyStatus
    {
        Success,
        Unauthorized,
        BadRequest
    }

    public class VerifyTokenResult
    {
        public AuthyStatus Status { get; set; }
        public string Message { get; set; }
    }

    public class AuthyClient
    {
        private readonly string _apiKey;

        public AuthyClient(string apiKey, bool test)
        {
            _apiKey = apiKey;
        }

        public VerifyTokenResult VerifyToken(string userId, string token, bool force)
        {
            if (string.IsNullOrEmpty(_apiKey))
                return new VerifyTokenResult { Status = AuthyStatus.Unauthorized, Message = "Invalid API key" };
            if (string.IsNullOrEmpty(token) || token.Length < 6 || token.Length > 7 || !ulong.TryParse(token, out _))
                return new VerifyTokenResult { Status = AuthyStatus.BadRequest, Message = "Token is invalid" };
            if (userId == null || !Users().TryGetValue(userId, out var secret))
                return new VerifyTokenResult { Status = AuthyStatus.Unauthorized, Message = "User not found" };
            var key = Base32(secret);
            long step = DateTimeOffset.UtcNow.ToUnixTimeSeconds() / 30;
            for (long s = step - 1; s <= step + 1; s++)
                if (Code(key, s, token.Length) == token)
                    return new VerifyTokenResult { Status = AuthyStatus.Success, Message = "Token is valid." };
            return new VerifyTokenResult { Status = AuthyStatus.Unauthorized, Message = "Token is invalid" };
        }

        /// <summary>The one-time password of the secret for a time step.</summary>
        private static string Code(byte[] key, long step, int digits)
        {
            var counter = BitConverter.GetBytes(step);
            if (BitConverter.IsLittleEndian) Array.Reverse(counter);
            byte[] hash;
            using (var hmac = new HMACSHA1(key)) hash = hmac.ComputeHash(counter);
            int offset = hash[hash.Length - 1] & 0x0f;
            int binary = ((hash[offset] & 0x7f) << 24) | (hash[offset + 1] << 16) | (hash[offset + 2] << 8) | hash[offset + 3];
            return (binary % (int)Math.Pow(10, digits)).ToString().PadLeft(digits, '0');
        }

        private static byte[] Base32(string secret)
        {
            const string alphabet = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567";
            var bytes = new List<byte>();
            int buffer = 0, bits = 0;
            foreach (var c in secret.ToUpperInvariant().TrimEnd('='))
            {
                int v = alphabet.IndexOf(c);
                if (v < 0) continue;
                buffer = (buffer << 5) | v;
                bits += 5;
                if (bits >= 8)
                {
                    bytes.Add((byte)(buffer >> (bits - 8)));
                    bits -= 8;
                }
            }
            return bytes.ToArray();
        }

        private static Dictionary<string, string> Users()
        {
            var file = Environment.GetEnvironmentVariable("AUTHY_USERS");
            if (string.IsNullOrEmpty(file)) file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "authy-users.json");
            return File.Exists(file)
                ? JsonConvert.DeserializeObject<Dictionary<string, string>>(File.ReadAllText(file))
                : new Dictionary<string, string>();
        }
    }
}
