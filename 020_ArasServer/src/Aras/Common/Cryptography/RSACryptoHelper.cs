/*
 * Verifies signed update content and encrypts data with one RSA public key, which is read from an
 * embedded resource. A single static provider is built on first use of the class and is shared by
 * every call.
 */
using System;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Serialization;
using System.IO;

namespace Aras.Common.Cryptography
{
    internal class RSACryptoHelper
    {
        /// <summary>
        /// Static initializers run in textual order, so this call also sets
        /// _deserializerRsaParameters; that field has no initializer of its own, so nothing
        /// overwrites it afterwards.
        /// </summary>
        private static RSACryptoServiceProvider _cryptoProvider = InitializeCryptoProvider();
        private static XmlSerializer _deserializerRsaParameters;

        // Deny instantiation
        private RSACryptoHelper()
        {
        }

        private static RSACryptoServiceProvider InitializeCryptoProvider()
        {
            _cryptoProvider = new RSACryptoServiceProvider();
            _deserializerRsaParameters = new XmlSerializer(typeof (RSAParameters));
            Assembly myAssembly = Assembly.GetExecutingAssembly();
            using (Stream deserialazationStream = myAssembly.GetManifestResourceStream("VersionConfig.public_key"))
            {
                // If the resource is absent, the provider keeps the key pair it generated for
                // itself, and Verify returns false for content signed with any other key.
                if(deserialazationStream != null)
                {
                    RSAParameters rsaParams = (RSAParameters)_deserializerRsaParameters.Deserialize(deserialazationStream);
                    _cryptoProvider.ImportParameters(rsaParams);
                }
            }
               
            return _cryptoProvider;
        }

        internal static bool Verify(Common.Service.UpdateInfo info)
        {
            if(string.IsNullOrEmpty(info.signature))
            {
                return false;
            }

            // A signature that is not valid base64 throws FormatException here. The raw UTF-8
            // bytes of the content go to VerifyData, which hashes them with SHA-1 itself.
            var signature = Convert.FromBase64String(info.signature);
            byte[] hashValue = Encoding.UTF8.GetBytes(info.content);

            using (SHA1CryptoServiceProvider sha1Hasher = new SHA1CryptoServiceProvider())
            {
                return _cryptoProvider.VerifyData(hashValue, sha1Hasher, signature);
            }
        }

        internal static byte[] Encrypt(byte[] data)
        {
            // Passing false selects PKCS#1 v1.5 padding instead of OAEP.
            return _cryptoProvider.Encrypt(data, false);
        }
    }
}
