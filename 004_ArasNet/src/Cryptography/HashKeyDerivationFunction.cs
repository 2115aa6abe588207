/*
 * Derives keys by an extract-then-expand scheme on HMAC-SHA256: Extract hashes the input material,
 * keyed by the salt, into a pseudo-random key, and Expand stretches that key to the requested
 * length. AesCryptoAlgorithm calls it with its 32-byte key and 16-byte IV lengths.
 */
using System;
using System.Security.Cryptography;

namespace Aras.Net.Cryptography
{
	internal class HashKeyDerivationFunction : IHashKeyDerivationFunction
	{
		public const int OutputKeyLength = 32;
		public const int OutputIvLength = 16;
		public const string ApplicationSpecificInformation = "Innovator";

		public byte[] DeriveKey(byte[] salt, byte[] inputKeyMaterial, byte[] info, int outputLength)
		{
			var prk = Extract(salt, inputKeyMaterial);
			return Expand(prk, info, outputLength);
		}

		private static byte[] Extract(byte[] salt, byte[] inputKeyMaterial)
		{
			return HashMessage(salt, inputKeyMaterial);
		}

		private static byte[] Expand(byte[] pseudoRandomKey, byte[] info, int outputLength)
		{
			var t = new byte[] { };
			var okm = new byte[outputLength];
			var n = outputLength;
			byte i = 1;

			while (n > 0)
			{
				var input = new byte[t.Length + info.Length + 1];
				Array.Copy(t, 0, input, 0, t.Length);
				Array.Copy(info, 0, input, t.Length, info.Length);
				// Each block hashes the previous block, the info bytes and a one-byte counter that
				// starts at 1.
				input[input.Length - 1] = i;
				t = HashMessage(pseudoRandomKey, input);
				// Each round yields 32 bytes and copies at most the n still needed: a 16-byte
				// request takes the first half of round one, and a 48-byte request takes two
				// rounds.
				Array.Copy(t, 0, okm, outputLength - n, Math.Min(t.Length, n));
				n -= t.Length;
				++i;
			}
			return okm;
		}

		private static byte[] HashMessage(byte[] key, byte[] message)
		{
			using (var hashProvider = new HMACSHA256())
			{
				hashProvider.Key = key;
				return hashProvider.ComputeHash(message);
			}
		}
	}
}
