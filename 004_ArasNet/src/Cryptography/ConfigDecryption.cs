/*
 * Turns configuration strings into a self-describing encrypted form and back. Encrypt runs
 * AesCryptoAlgorithm on the content and wraps the Base64 result with a marker, the key container
 * name and a storage letter through CryptoStringData.Serialize. Decrypt parses the string with
 * Deserialize; when it matches that layout, it rebuilds AesCryptoAlgorithm from the stored
 * container and store, and otherwise returns the content as given, so plain values pass through
 * unchanged.
 */
using System;
using System.Globalization;

namespace Aras.Net.Cryptography
{
	public static class ConfigDecryption
	{
		internal const string IdentifierOfEncryptedStringByAesAlgorithm = "###2#";
		internal const string MachineKeyStorageIdentifier = "m";
		internal const string UserKeyStorageIdentifier = "u";

		public static string Decrypt(string content)
		{
			string result = content;
			CryptoStringData data = CryptoStringData.Deserialize(content);
			if (data != null)
			{
				// Only the letter "m" selects the machine store; any other storage letter opens
				// the user store.
				AesCryptoAlgorithm cryptoAlgorithm = new AesCryptoAlgorithm(data.KeyContainerName, data.KeyStorageIdentifier.Equals(MachineKeyStorageIdentifier, StringComparison.Ordinal));
				result = cryptoAlgorithm.Decrypt(data.EncryptedValue);
			}
			return result;
		}

		public static string Encrypt(string content)
		{
			// Uses the default container in the machine store.
			return Encrypt(content, AesCryptoAlgorithm.DefaultContainerName, true);
		}

		public static string Encrypt(string content, string keyContainerName, bool useMachineKeyStore)
		{
			var storageId = useMachineKeyStore ? MachineKeyStorageIdentifier : UserKeyStorageIdentifier;

			var cryptoAlgorithm = new AesCryptoAlgorithm(keyContainerName, useMachineKeyStore);
			var encryptedValue = cryptoAlgorithm.Encrypt(content);

			CryptoStringData data = new CryptoStringData(IdentifierOfEncryptedStringByAesAlgorithm, keyContainerName, storageId, encryptedValue);
			return data.Serialize();
		}

		internal class CryptoStringData
		{
			public string Identifier { get; }
			public string KeyContainerName { get; }
			public string KeyStorageIdentifier { get; }
			public string EncryptedValue { get; }

			internal CryptoStringData(string identifierOfEncryptedString, string keyContainerName, string keyStorageIdentifier, string encryptedValue)
			{
				Identifier = identifierOfEncryptedString;
				KeyContainerName = keyContainerName;
				KeyStorageIdentifier = keyStorageIdentifier;
				EncryptedValue = encryptedValue;
			}

			internal string Serialize()
			{
				// Example: container k in the machine store gives "###2#k#m#" followed by the
				// Base64 ciphertext.
				return string.Format(CultureInfo.InvariantCulture, "{0}{1}#{2}#{3}", Identifier, KeyContainerName, KeyStorageIdentifier, EncryptedValue);
			}

			internal static CryptoStringData Deserialize(string data)
			{
				CryptoStringData result = null;
				if (!string.IsNullOrWhiteSpace(data) && data.StartsWith(IdentifierOfEncryptedStringByAesAlgorithm, StringComparison.Ordinal))
				{
					// Splitting "###2#k#m#XYZ" on '#' gives "", "", "", "2", "k", "m", "XYZ"; the
					// limit of 7 keeps any later '#' inside the last part.
					string[] parts = data.Split(new[] { '#' }, 7);
					if (parts.Length == 7
						&& parts[3].Equals("2", StringComparison.Ordinal))
					{
						var keyContainerName = parts[4];
						var keyStorageIdentifier = parts[5];
						var encryptedValue = parts[6];

						result = new CryptoStringData(IdentifierOfEncryptedStringByAesAlgorithm, keyContainerName, keyStorageIdentifier, encryptedValue);
					}
				}
				return result;
			}
		}
	}
}
