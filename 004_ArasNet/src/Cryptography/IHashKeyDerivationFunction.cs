/*
 * Contract for deriving outputLength bytes from key material.
 */
namespace Aras.Net.Cryptography
{
	internal interface IHashKeyDerivationFunction
	{
		byte[] DeriveKey(byte[] salt, byte[] inputKeyMaterial, byte[] info, int outputLength);
	}
}
