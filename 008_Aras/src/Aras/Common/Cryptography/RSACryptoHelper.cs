/*
 * Checks signed update notifications against an RSA public key embedded in the assembly. The
 * static field initializer loads the key once by deserializing the VersionConfig.public_key
 * resource from XML into RSAParameters. Verify then checks a Base64 signature over the UTF-8 text
 * of an UpdateInfo's content.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Serialization;
using Aras.Common.Service;

namespace Aras.Common.Cryptography
{
    internal class RSACryptoHelper
    {
        /// <summary>
        /// The _crypto provider
        /// </summary>
        private static RSACryptoServiceProvider _cryptoProvider = InitializeCryptoProvider();
        /// <summary>
        /// The _deserializer RSA parameters
        /// </summary>
        private static XmlSerializer _deserializerRsaParameters;

        /// <summary>
        /// Prevents a default instance of the <see cref="RSACryptoHelper"/> class from being created.
        /// </summary>
        private RSACryptoHelper()
        {
        }

        /// <summary>
        /// Initializes the crypto provider.
        /// </summary>
        private static RSACryptoServiceProvider InitializeCryptoProvider()
        {
            _cryptoProvider = new RSACryptoServiceProvider();
            // The serializer goes into a static field declared after _cryptoProvider. That field
            // has no initializer of its own, so the value set here survives static initialization.
            _deserializerRsaParameters = new XmlSerializer(typeof(RSAParameters));

            Assembly assemblyInfo = Assembly.GetExecutingAssembly();
            using (Stream publicKey = assemblyInfo.GetManifestResourceStream("VersionConfig.public_key"))
            {
                // If the resource is absent, no key is imported and the provider keeps its own
                // default key, which Verify then checks against.
                if (publicKey != null)
                {
                    RSAParameters key = (RSAParameters) _deserializerRsaParameters.Deserialize(publicKey);
                    _cryptoProvider.ImportParameters(key);
                }
            }
            return _cryptoProvider;
        }

        /// <summary>
        /// Verifies the specified info.
        /// </summary>
        /// <param name="info">The info.</param>
        internal static bool Verify(UpdateInfo info)
        {
            // A null or empty signature returns false before any decoding. Malformed Base64 makes
            // FromBase64String throw FormatException, and null content makes GetBytes throw
            // ArgumentNullException.
            if (string.IsNullOrEmpty(info.signature))
                return false;

            byte[] dataSignature = Convert.FromBase64String(info.signature);
            byte[] dataContent = Encoding.UTF8.GetBytes(info.content);

            using (SHA1CryptoServiceProvider sha1 = new SHA1CryptoServiceProvider())
            {
                // Hashes the content bytes with SHA-1 and returns whether the signature matches
                // that digest under the imported key.
                return _cryptoProvider.VerifyData(dataContent, sha1, dataSignature);
            }
        }
    }
}
