/*
 * Makes and checks short-lived tokens of 40 bytes in URL-safe base64. A token holds the 16 GUID
 * bytes XORed with the 8-byte UTC time, then the plain GUID, then the time itself. CheckToken
 * redoes the XOR from the last two parts, compares the result with the first part and then checks
 * the token's age.
 */
using System;
using System.Web;
using System.Linq;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Utils
{
    internal static class VaultServerTokenGenerator
    {
        // Seconds a token is accepted after it is made: the vault makes a new one for each request as it sends it.
        private const int TokenTimeout = 100;

        public static string GenerateToken()
        {
            var utcNowBytes = BitConverter.GetBytes(DateTime.UtcNow.ToBinary());
            var guidBytes = Guid.NewGuid().ToByteArray();
            var result = guidBytes.XorEncryptDecrypt(utcNowBytes).Concat(guidBytes).Concat(utcNowBytes).ToArray();
            return HttpServerUtility.UrlTokenEncode(result);
        }

        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")]
        public static bool CheckToken(string token)
        {
            try
            {
                var tokenBytes = HttpServerUtility.UrlTokenDecode(token);
                // Bytes from 32 onward are the time. guidOrginal holds the XORed block, and
                // guidChecked XORs the plain GUID with the time bytes again, so the two match only
                // for an intact token.
                var key = tokenBytes.Skip(32).ToArray();
                var guidOrginal = new Guid(tokenBytes.Take(16).ToArray());
                var guidChecked = new Guid(tokenBytes.Skip(16).Take(16).XorEncryptDecrypt(key).ToArray());

                return guidOrginal == guidChecked && (DateTime.UtcNow - DateTime.FromBinary(BitConverter.ToInt64(key, 0))).TotalSeconds <= TokenTimeout;
            }
            catch
            {
                // A null token, text that will not decode, or too few bytes for a Guid or the
                // Int64 all throw, and each of these ends here as false.
                return false;
            }
        }

        private static System.Collections.Generic.IEnumerable<byte> XorEncryptDecrypt(this System.Collections.Generic.IEnumerable<byte> input, System.Collections.Generic.IList<byte> pattern)
        {
            // The pattern repeats every pattern.Count bytes (8 for the time bytes), and XOR undoes
            // itself, so the same call both builds the first block and checks it.
            return input.Select((b, i) => (byte)(b ^ pattern[i % pattern.Count]));
        }
    }
}
