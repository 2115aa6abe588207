/*
 * Round-trips a connection string through ConfigDecryption with a newly made RSA key container. It
 * also checks that values without a complete encrypted prefix come back unchanged, while a
 * complete prefix naming a missing container throws.
 */
using System;
using System.Security.Cryptography;
using Aras.Net.Cryptography;
using Xunit;

namespace Aras.Net.Tests
{
    public class ConfigDecryptionTests
    {
        [Fact]
        public void EncryptedValueDecryptsWithTheSameKeyContainer()
        {
            // A new container name on each run, so no key left from an earlier run can be picked
            // up.
            string container = "tests-" + Guid.NewGuid().ToString("N");
            // The container must exist: ConfigDecryption opens it with UseExistingKey.
            using (var rsa = new RSACryptoServiceProvider(new CspParameters { KeyContainerName = container, KeyNumber = (int)KeyNumber.Exchange, ProviderType = 1 }))
            {
                // Keeps the key stored under the container name while Encrypt and Decrypt open it
                // by that name; turning this off before disposal lets the provider delete the key
                // again.
                rsa.PersistKeyInCsp = true;
                string encrypted = ConfigDecryption.Encrypt("Server=127.0.0.1;pwd=secret", container, false);
                Assert.StartsWith("###2#" + container + "#u#", encrypted);
                Assert.DoesNotContain("secret", encrypted);
                Assert.Equal("Server=127.0.0.1;pwd=secret", ConfigDecryption.Decrypt(encrypted));
                rsa.PersistKeyInCsp = false;
            }
        }

        [Fact]
        public void PlainValuesPassThroughAndAMissingKeyContainerFails()
        {
            Assert.Equal("plain value", ConfigDecryption.Decrypt("plain value"));
            // The prefix alone is not enough: without the container and mode fields the value is
            // returned as it was given.
            Assert.Equal("###2#only-three-parts", ConfigDecryption.Decrypt("###2#only-three-parts"));
            Assert.ThrowsAny<CryptographicException>(() => ConfigDecryption.Decrypt("###2#no-such-container-" + Guid.NewGuid().ToString("N") + "#u#AAAA"));
        }
    }
}
