// Stand-in for the key assembly (cryptokey.dll) that holds the public key of the feature
// licences. No key is shipped: every request for it is refused, so no feature licence or
// feature tree can be decrypted and every licensed feature stays refused.
using System;

namespace Aras.Cryptokey
{
    public class CryptoKey
    {
        private static readonly CryptoKey provider = new CryptoKey();

        private CryptoKey()
        {
        }

        public static CryptoKey Provider
        {
            get { return provider; }
        }

        public string RsaPublicKeyXmlString
        {
            get { throw new InvalidOperationException("No licence key is installed."); }
        }
    }
}
