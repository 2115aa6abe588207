/*
 * Encrypts and decrypts UTF-8 strings with AES in CBC mode, taking key and IV from an RSA key pair
 * held in a named key container. The constructor opens that container and hands the provider to
 * Initialize, which derives both values through HashKeyDerivationFunction and keeps one encryptor
 * and one decryptor for every later call. Encrypt prepends four random bytes and returns Base64,
 * and Decrypt reverses both steps.
 */
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace Aras.Net.Cryptography
{
	internal class AesCryptoAlgorithm : IAesCryptoAlgorithm
	{
		internal const int LengthOfDynamicPrefixForEncryption = 4;
		public const string DefaultContainerName = "NetFrameworkConfigurationKey";

		private HashKeyDerivationFunction _keyProvider;
		private ICryptoTransform _aesEncryptor;
		private ICryptoTransform _aesDecryptor;

		public AesCryptoAlgorithm(string keyContainerName, bool useMachineKeyStore = true)
		{
			CspParameters cspParameters = new CspParameters()
			{
				KeyContainerName = keyContainerName,
				KeyNumber = (int)KeyNumber.Exchange,
				ProviderType = 1 /*PROV_RSA_FULL*/
			};

			if (useMachineKeyStore)
			{
				cspParameters.Flags |= CspProviderFlags.UseMachineKeyStore;
			}

			// UseExistingKey makes the provider throw a CryptographicException when the container
			// does not exist, instead of creating a fresh key that could not decrypt earlier
			// values.
			cspParameters.Flags |= CspProviderFlags.UseExistingKey;

			using (var rsaCryptoProvider = new RSACryptoServiceProvider(cspParameters))
			{
				Initialize(rsaCryptoProvider);
			}
		}

		private void Initialize(RSACryptoServiceProvider cryptoProvider)
		{
			_keyProvider = new HashKeyDerivationFunction();

			// Passing true exports the private part, since D and P are the key material; a
			// non-exportable key makes this call throw.
			RSAParameters parameters = cryptoProvider.ExportParameters(true);

			using (var aes = Aes.Create())
			{
				// The 32-byte key comes from the private exponent and the 16-byte IV from the
				// first prime, so both stay fixed for a given container.
				aes.Key = DeriveKey(parameters.D, HashKeyDerivationFunction.OutputKeyLength);
				aes.IV = DeriveKey(parameters.P, HashKeyDerivationFunction.OutputIvLength);
				aes.Mode = CipherMode.CBC;

				_aesEncryptor = aes.CreateEncryptor();
				_aesDecryptor = aes.CreateDecryptor();
			}
		}

		private byte[] DeriveKey(byte[] keyMaterial, int outputKeyLength)
		{
			var salt = new byte[] { };
			var info = Encoding.UTF8.GetBytes(HashKeyDerivationFunction.ApplicationSpecificInformation);
			return _keyProvider.DeriveKey(salt, keyMaterial, info, outputKeyLength);
		}

		private static byte[] GenerateRandomPrefix(int prefixLength)
		{
			byte[] prefix = new byte[prefixLength];
			using (var rng = RandomNumberGenerator.Create())
			{
				rng.GetBytes(prefix);
			}
			return prefix;
		}

		public string Encrypt(string input)
		{
			byte[] encrypted;

			// With key and IV fixed, this random prefix is what makes two encryptions of the same
			// text give different output.
			byte[] prefix = GenerateRandomPrefix(LengthOfDynamicPrefixForEncryption);
			byte[] decrypted = Encoding.UTF8.GetBytes(input);

			// Create the streams used for encryption.
			using (MemoryStream msEncrypt = new MemoryStream())
			{
				using (CryptoStream csEncrypt = new CryptoStream(msEncrypt, _aesEncryptor, CryptoStreamMode.Write))
				{
					csEncrypt.Write(prefix, 0, LengthOfDynamicPrefixForEncryption);
					csEncrypt.Write(decrypted, 0, decrypted.Length);
					// Example: "abc" plus the prefix is 7 bytes, padded to one 16-byte block,
					// which becomes 24 Base64 characters.
					csEncrypt.FlushFinalBlock();
				}
				encrypted = msEncrypt.ToArray();
			}

			return System.Convert.ToBase64String(encrypted);
		}

		public string Decrypt(string input)
		{
			string result;
			byte[] encrypted = System.Convert.FromBase64String(input);

			// Create the streams used for decryption.
			using (MemoryStream msDecrypt = new MemoryStream())
			{
				using (CryptoStream csDecrypt = new CryptoStream(msDecrypt, _aesDecryptor, CryptoStreamMode.Write))
				{
					csDecrypt.Write(encrypted, 0, encrypted.Length);
					csDecrypt.FlushFinalBlock();
				}
				// The decrypted bytes still begin with the four random prefix bytes written by
				// Encrypt, so they are dropped before UTF-8 decoding.
				result = Encoding.UTF8.GetString(msDecrypt.ToArray().Skip(LengthOfDynamicPrefixForEncryption).ToArray());
			}
			return result;
		}
	}
}
