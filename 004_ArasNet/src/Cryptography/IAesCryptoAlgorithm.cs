/*
 * Contract for string encryption whose output Decrypt turns back.
 */
namespace Aras.Net.Cryptography
{
	internal interface IAesCryptoAlgorithm
	{
		string Encrypt(string input);

		string Decrypt(string input);
	}
}
