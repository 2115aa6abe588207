/*
 * Parses a private key blob made of a 32-byte header followed by an RSA private key in CRT form.
 * It exposes the key both as BouncyCastle parameters and as an RSACryptoServiceProvider. The byte
 * order of the header is detected from its cookie. The length, format version and software version
 * are then checked before the key ID, key version and key bytes are read.
 */
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;
using System;
using System.Security.Cryptography;

namespace Aras.Server.FileExchange.SelvaTia
{
	class AwPrivateKey
	{
		public string KeyId;
		public short KeyVersion;
		public AsymmetricKeyParameter Parametrs;
		public RSACryptoServiceProvider PrivateKey;
		/// <summary>
		/// Key size in whole bytes; FileDecryptingInputStream refuses private keys above 128.
		/// </summary>
		public int BlockSize;
		/// <summary>
		/// Declared length of the blob; any bytes past it are ignored, so a longer array is
		/// accepted.
		/// </summary>
		public short RawLength;
		public AwPrivateKey (byte[] awPrivateKeyBytes)
		{
			if (awPrivateKeyBytes.Length < 32) {
				throw new ArgumentException ("Lorrero private key is too short");
			}

			// The cookie at offset 4 picks the byte order. If it reads correctly as big-endian,
			// every field is read big-endian; otherwise little-endian is used, and a cookie that
			// matches in neither order is rejected.
			bool wantBigEndian = EncryptionUtil.big_endian_to_int (awPrivateKeyBytes, 4) == -559039810;
			int cookie = x_endian_to_int (awPrivateKeyBytes, 4, wantBigEndian);
			if (cookie != -559039810) {
				throw new ArgumentException ("Lorrero private key has incorrect cookie");
			}

			RawLength = x_endian_to_short (awPrivateKeyBytes, 0, wantBigEndian);
			// Lengths of 32768 or more read back negative as a short and fail the lower bound.
			if (RawLength > awPrivateKeyBytes.Length || RawLength < 32) {
				throw new ArgumentException ("Lorrero private key has incorrect length field");
			}

			int version = x_endian_to_short (awPrivateKeyBytes, 2, wantBigEndian);
			if (version != 1) {
				throw new ArgumentException ("Lorrero private key has unknown version number");
			}

			int awVersion = x_endian_to_short (awPrivateKeyBytes, 8, wantBigEndian);
			if (awVersion != 1) {
				throw new ArgumentException ("Lorrero private key has unknown software version number");
			}

			KeyVersion = x_endian_to_short (awPrivateKeyBytes, 10, wantBigEndian);
			KeyId = EncryptionUtil.get_key_id (awPrivateKeyBytes, 16);

			// Key bytes run from offset 32 up to RawLength; for example, RawLength 640 gives 608
			// key bytes.
			byte[] rfc2437PrivateKeyBytes = new byte [RawLength - 32];
			Array.Copy (awPrivateKeyBytes, 32, rfc2437PrivateKeyBytes, 0, rfc2437PrivateKeyBytes.Length);

			AsymmetricKeyParameter parametrs = PrivateKeyFactory.CreateKey(rfc2437PrivateKeyBytes);
			// A key that is not in RSA CRT form makes this cast throw InvalidCastException.
			RsaPrivateCrtKeyParameters BCrt = (RsaPrivateCrtKeyParameters)parametrs;
			RSAParameters Rrt = new RSAParameters
				{
					Modulus = BCrt.Modulus.ToByteArrayUnsigned(),
					P = BCrt.P.ToByteArrayUnsigned(),
					Q = BCrt.Q.ToByteArrayUnsigned(),
					DP = BCrt.DP.ToByteArrayUnsigned(),
					DQ = BCrt.DQ.ToByteArrayUnsigned(),
					InverseQ = BCrt.QInv.ToByteArrayUnsigned(),
					D = BCrt.Exponent.ToByteArrayUnsigned(),
					Exponent = BCrt.PublicExponent.ToByteArrayUnsigned()
				};
			RSACryptoServiceProvider PK = new RSACryptoServiceProvider();
			{
				PK.ImportParameters(Rrt);
				try {
					Parametrs=parametrs;
					PrivateKey=PK;
				} catch (Exception e1) {
					throw new ArgumentException("Invalid Lorrero private key: " + e1.Message);
				}
				// Rounds the bit size up to whole bytes; for example, 1024 bits gives 128 and 2047
				// bits gives 256.
				BlockSize=(PrivateKey.KeySize + 7) / 8;
			}
		}

        static int x_endian_to_int(byte[] bytes, int offset, bool wantBigEndian)
        {
            if (!wantBigEndian) {
                return EncryptionUtil.little_endian_to_int(bytes, offset);
            }
            return EncryptionUtil.big_endian_to_int(bytes, offset);
        }

        static short x_endian_to_short(byte[] bytes, int offset, bool wantBigEndian)
        {
            if (!wantBigEndian) {
                return EncryptionUtil.little_endian_to_short(bytes, offset);
            }
            return EncryptionUtil.big_endian_to_short(bytes, offset);
        }

    }
}
