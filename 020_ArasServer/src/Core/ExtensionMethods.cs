using System;
using System.Text;
namespace Aras.Server.Core
{
	internal static class ExtensionMethods
	{
		/// <summary>
		/// Returns input string with XML special characters escaped
		/// </summary>
		/// <param name="input"></param>
		/// <returns></returns>
		internal static String EscapeXml(this string input)
		{
			var result = input;
			// Null and empty inputs are returned unchanged.
			if (!String.IsNullOrEmpty(input))
				result = System.Security.SecurityElement.Escape(input);

			return result;
		}

		/// <summary>
		/// Returns string representing Base64 MD5 hash of input string
		/// </summary>
		/// <param name="input"></param>
		/// <returns></returns>
		internal static String Md5String64(this string input)
		{
			using (var md5 = new System.Security.Cryptography.MD5CryptoServiceProvider())
			{
				// A null input throws.
				var encoding = new UTF8Encoding();
				var bytes = encoding.GetBytes(input);
				var hash = md5.ComputeHash(bytes);
				return Convert.ToBase64String(hash);
			}
		}

		/// <summary>
		/// Returns string representing HEX MD5 hash of input string
		/// </summary>
		/// <param name="input"></param>
		/// <returns></returns>
		internal static String Md5String16(this string input)
		{
			using (var md5 = new System.Security.Cryptography.MD5CryptoServiceProvider())
			{
				var encoding = new UTF8Encoding();
				var bytes = encoding.GetBytes(input);
				var hash = md5.ComputeHash(bytes);
				// MD5 gives 16 bytes, each written as two uppercase hex digits, so the result has
				// 32 characters; the capacity of 16 only grows.
				var md5String = new StringBuilder(16);
				for (var i = 0; i <= 15; i++)
					md5String.AppendFormat("{0:X2}", hash[i]);

				return md5String.ToString();
			}
		}
	}
}
