/*
 * Parses a public key blob whose 32-byte header is always big-endian and whose remainder is an RSA
 * public key. It keeps the key as BouncyCastle parameters and as an RSACryptoServiceProvider.
 * Unlike the private key blob, the length field must equal the array length exactly.
 */
using System;
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;

namespace Aras.Server.FileExchange.SelvaTia
{
	class AwPublicKey
	{
		internal string KeyId;
		internal short KeyVersion;
		/// <summary>
		/// FileDecryptingInputStream uses these to initialise its signature verifier.
		/// </summary>
		internal AsymmetricKeyParameter Parametrs;
		internal RSACryptoServiceProvider PublicKey;
		/// <summary>
		/// Modulus size in whole bytes; FileDecryptingInputStream rejects sender keys above 256.
		/// </summary>
		internal int BlockSize;
        public AwPublicKey (byte[] awPublicKeyBytes)
		{
			if (awPublicKeyBytes.Length < 32) {
				throw new ArgumentException ("Lorrero public key is too short");
			}

			// Trailing bytes are not tolerated, and arrays of 32768 bytes or more can never match,
			// since the short field holds at most 32767.
			if (EncryptionUtil.big_endian_to_short (awPublicKeyBytes, 0) != awPublicKeyBytes.Length) {
				throw new ArgumentException ("Lorrero public key has incorrect length field");
			}

			int version = EncryptionUtil.big_endian_to_short (awPublicKeyBytes, 2);
			if (version != 1) {
				throw new ArgumentException ("Lorrero public key has unknown version number");
			}

			if (EncryptionUtil.big_endian_to_int (awPublicKeyBytes, 4) != -559039810) {
				throw new ArgumentException ("Lorrero public key has incorrect cookie");
			}

			int awVersion = EncryptionUtil.big_endian_to_short (awPublicKeyBytes, 8);
			if (awVersion != 1) {
				throw new ArgumentException ("Lorrero public key has unknown software version number");
			}

			KeyVersion = EncryptionUtil.big_endian_to_short (awPublicKeyBytes, 10);
			KeyId = EncryptionUtil.get_key_id (awPublicKeyBytes, 16);

			byte[] rfc2437PublicKeyBytes = new byte [awPublicKeyBytes.Length - 32];
			Array.Copy (awPublicKeyBytes, 32, rfc2437PublicKeyBytes, 0, rfc2437PublicKeyBytes.Length);

			AsymmetricKeyParameter parametrs = PublicKeyFactory.CreateKey(rfc2437PublicKeyBytes);
			// Throws InvalidCastException if the decoded key is not an RSA key.
			RsaKeyParameters BCrt = (RsaKeyParameters)parametrs;
			RSAParameters Rrt = new RSAParameters
			{
				Modulus = BCrt.Modulus.ToByteArrayUnsigned(),
				Exponent = BCrt.Exponent.ToByteArrayUnsigned()
			};
			RSACryptoServiceProvider PK = new RSACryptoServiceProvider(); {
				PK.ImportParameters(Rrt);
				try {
					Parametrs = parametrs;
					PublicKey = PK;
				} catch (Exception e1) {
					throw new ArgumentException ("Invalid Lorrero public key: " + e1.Message);
				}
				BlockSize = (PublicKey.KeySize + 7) / 8;
			}
		}
    }
}
