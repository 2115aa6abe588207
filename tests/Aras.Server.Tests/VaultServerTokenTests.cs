/*
 * Checks that VaultServerTokenGenerator.CheckToken accepts a token stamped now and refuses one
 * stamped ten minutes ago.
 */
using System;
using System.Linq;
using System.Web;
using Aras.Utils;
using Xunit;

namespace Aras.Server.Tests
{
    public class VaultServerTokenTests
    {
        [Fact]
        public void ATokenMadeTenMinutesAgoIsRefused()
        {
            Func<DateTime, string> madeAt = time =>
            {
                var timeBytes = BitConverter.GetBytes(time.ToBinary());
                var randomBytes = Guid.NewGuid().ToByteArray();
                // Layout built here: 16 GUID bytes, each XORed with time byte i % 8. Then the same
                // 16 bytes unchanged, then the 8 time bytes, all URL-token encoded.
                return HttpServerUtility.UrlTokenEncode(randomBytes.Select((b, i) => (byte)(b ^ timeBytes[i % 8])).Concat(randomBytes).Concat(timeBytes).ToArray());
            };

            Assert.True(VaultServerTokenGenerator.CheckToken(madeAt(DateTime.UtcNow)));
            Assert.False(VaultServerTokenGenerator.CheckToken(madeAt(DateTime.UtcNow.AddMinutes(-10))));
        }
    }
}
