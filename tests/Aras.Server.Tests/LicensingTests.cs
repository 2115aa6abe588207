/*
 * Checks that FeatureLicense.DecryptLicense throws FeatureLicenseDecryptException for a licence
 * made from seeded random bytes that the installed key never signed.
 */
using System;
using Aras.Server.Licensing;
using Xunit;

namespace Aras.Server.Tests
{
    public class LicensingTests
    {
        [Fact]
        public void AFeatureLicenceNotSignedWithTheInstalledKeyIsRefused()
        {
            var bytes = new byte[256];
            new Random(1).NextBytes(bytes);
            // The licence is two Base64 parts joined by '|': all 256 bytes, then their first 128.
            string licence = Convert.ToBase64String(bytes) + "|" + Convert.ToBase64String(bytes, 0, 128);

            Assert.Throws<FeatureLicenseDecryptException>(() => FeatureLicense.DecryptLicense(licence, new Server.MessageNames()));
        }
    }
}
