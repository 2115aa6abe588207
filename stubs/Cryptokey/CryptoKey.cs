// Stand-in for the key assembly (cryptokey.dll) that holds the maker's public key of the feature
// licences and the feature tree, which can't be had. It holds the public half of a fresh RSA key
// pair whose private half was never kept: nothing decrypts to a licence under it, so every
// feature licence and feature tree is refused the way a wrongly signed one is
// (FeatureLicenseDecryptException).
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
            get { return "<RSAKeyValue><Modulus>8C2uGKh/M8C2l3pFahGjrZuhJk3Zr5aeQ4/fn0A0EomIc4+3nLbksWQVimW38mlfPAJIi4V/Ua1tUAmTfm2fzjSim1sBRO/kwgxIWYwd3653c51FrJgfADdK0t350u4lqG7+BlkSghY3tQedZaUUwNbVYIrxiqPPGymoRxRf/XY6Hx8DFsCCD3WUj19ewChDEN5xt7OYHk0BbhbVhwzTG7hrm8cF2aqSkhkHUjHCopfrZJLssqmjjQsijtkD064f9W3pbKpH5YcaN+DMMPMjzXaAEJzvRuBirPlIrzl6TxRm41aqlTmdTfnmuki+iyxNEl+rSap3rnYhL4U7qA7XIQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"; }
        }
    }
}
