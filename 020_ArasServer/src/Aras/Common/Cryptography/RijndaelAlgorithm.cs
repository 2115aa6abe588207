/*
 * Generates one Rijndael key and IV per process when the static field is initialized, and encrypts
 * strings with them; the Key and IV getters hand out that pair only after RSACryptoHelper.Encrypt
 * and Base64 encoding.
 */
using System;
using System.IO;
using System.Security.Cryptography;

namespace Aras.Common.Cryptography
{
	internal sealed class RijndaelAlgorithm
	{
		private RijndaelAlgorithm() { }

		internal static string Key
		{
			get
			{
				byte[] bytesEncoded = RSACryptoHelper.Encrypt(provider.Key);
				return Convert.ToBase64String(bytesEncoded);
			}
		}

		internal static string IV
		{
			get
			{
				byte[] bytesEncoded = RSACryptoHelper.Encrypt(provider.IV);
				return Convert.ToBase64String(bytesEncoded);
			}
		}

		private static RijndaelManaged provider = InitRijndaelAlgorithm();

		private static RijndaelManaged InitRijndaelAlgorithm()
		{
			provider = new RijndaelManaged();
			provider.GenerateKey();
			provider.GenerateIV();
			return provider;
		}

		internal static string EncryptToString(string data)
		{
			byte[] bytesEncoded = Encrypt(data);
			return Convert.ToBase64String(bytesEncoded);
		}

		internal static byte[] Encrypt(string data)
		{
			byte[] result = null;
			using (MemoryStream encrypted = new MemoryStream())
			{
				var encryptor = provider.CreateEncryptor();
				using (CryptoStream cs = new CryptoStream(encrypted, encryptor, CryptoStreamMode.Write))
				using (StreamWriter sw = new StreamWriter(cs))
				{
					sw.Write(data);
				}
				// Read only after the using block, because disposing the writer closes the
				// CryptoStream, which writes the final padded block.
				result = encrypted.ToArray();
			}
			return result;
		}
	}
}
