using System;
using System.Security.Cryptography;

namespace Aras.Cryptography
{
	/// <summary>
	/// This static class provides wrapper around crypto-safe guid generation
	/// </summary>
	internal static class SecureGuid
	{
		/// <summary>
		/// Creates secure cryptographicaly GUID 
		/// </summary>
		/// <returns>cryptographically safe Guid</returns>
		internal static Guid NewGuid()
		{
			using(RNGCryptoServiceProvider rng = new RNGCryptoServiceProvider())
			{
				byte[] bytes = new byte[16];
				rng.GetBytes(bytes);
				return new Guid(bytes);
			}
		}
	}
}
