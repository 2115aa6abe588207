/*
 * Converts bytes to and from a URL-friendly Base64 token. '+' and '/' become '-' and '_', and the
 * trailing '=' padding is replaced by one digit giving the pad count, which UrlTokenDecode reads
 * to restore the padding.
 */
using System;

namespace Aras.Net
{
	internal class HttpServerUtility
	{
		internal static string UrlTokenEncode(byte[] input)
		{
			if (input == null)
			{
				throw new ArgumentNullException("input");
			}
			if (input.Length < 1)
			{
				return string.Empty;
			}
			string valueToEncode = null;
			int paddingCount = 0;
			char[] buffer = null;
			valueToEncode = Convert.ToBase64String(input);
			if (valueToEncode == null)
			{
				return null;
			}
			paddingCount = valueToEncode.Length;
			for (; paddingCount > 0; paddingCount--)
			{
				if (valueToEncode[paddingCount - 1] != '=')
				{
					break;
				}
			}
			buffer = new char[paddingCount + 1];
			// Example: byte 0x01 is "AQ==" in Base64; two pads are cut, so the token is "AQ2".
			buffer[paddingCount] = (char)(0x30 + valueToEncode.Length - paddingCount);
			for (int i = 0; i < paddingCount; i++)
			{
				char ch = valueToEncode[i];
				switch (ch)
				{
					case '+':
						buffer[i] = '-';
						continue;
					case '/':
						buffer[i] = '_';
						continue;
					case '=':
						buffer[i] = ch;
						continue;
				}
				buffer[i] = ch;
			}
			return new string(buffer);
		}

		internal static byte[] UrlTokenDecode(string input)
		{
			if (input == null)
			{
				throw new ArgumentNullException("input");
			}
			int inputLength = input.Length;
			if (inputLength < 1)
			{
				return new byte[0];
			}
			// The final character is read as the pad count; values outside 0 to 10 make the method
			// return null rather than throw.
			int lastChar = input[inputLength - 1] - '0';
			if (lastChar < 0 || lastChar > 10)
			{
				return null;
			}
			// For "AQ2", 3 - 1 + 2 gives 4 characters: "AQ" plus the two '=' restored below.
			char[] buffer = new char[inputLength - 1 + lastChar];
			for (int i = 0; i < inputLength - 1; i++)
			{
				char ch = input[i];
				switch (ch)
				{
					case '-':
						buffer[i] = '+';
						continue;
					case '_':
						buffer[i] = '/';
						continue;
				}
				buffer[i] = ch;
			}
			for (int i = inputLength - 1; i < buffer.Length; i++)
			{
				buffer[i] = '=';
			}
			return Convert.FromBase64CharArray(buffer, 0, buffer.Length);
		}
	}
}
