using System;
using System.Text;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace Tests.FileExchange
{
    /// <summary>An RSA pair (1024 bits unless given) in the key format that the encryption code reads, as hex text.</summary>
    internal sealed class LorreroKeys
    {
        internal string PublicHex;
        internal string PrivateHex;

        internal LorreroKeys(string keyId, int bits = 1024)
        {
            var generator = new RsaKeyPairGenerator();
            generator.Init(new KeyGenerationParameters(new SecureRandom(), bits));
            AsymmetricCipherKeyPair pair = generator.GenerateKeyPair();
            PublicHex = Wrap(SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(pair.Public).GetDerEncoded(), keyId);
            PrivateHex = Wrap(PrivateKeyInfoFactory.CreatePrivateKeyInfo(pair.Private).GetDerEncoded(), keyId);
        }

        // Length, version 1, cookie 0xDEADBABE, software version 1, key version 1, key id at 16, DER key from 32.
        private static string Wrap(byte[] der, string keyId)
        {
            var bytes = new byte[32 + der.Length];
            bytes[0] = (byte)(bytes.Length >> 8); bytes[1] = (byte)bytes.Length;
            bytes[3] = 1;
            bytes[4] = 0xDE; bytes[5] = 0xAD; bytes[6] = 0xBA; bytes[7] = 0xBE;
            bytes[9] = 1;
            bytes[11] = 1;
            Encoding.ASCII.GetBytes(keyId).CopyTo(bytes, 16);
            der.CopyTo(bytes, 32);
            return BitConverter.ToString(bytes).Replace("-", "");
        }
    }
}
