using System.Text;

namespace Aras.Server.FileExchange.SelvaTia
{
	//This class contains the methods associated with strings conversions between C# and Java
	internal static class StringHelperClass
	{
		//******************************************************************
		//******** Support Methods, NOT the Java Originals! ****************
		//******************************************************************
		internal static string NewString(byte[] bytes, int index, int count)
		{
			return System.Text.Encoding.UTF8.GetString(bytes, index, count);
		}

		internal static byte[] GetBytes(this string self)
		{
			return GetSBytesForEncoding(System.Text.Encoding.UTF8, self);
		}

		private static byte[] GetSBytesForEncoding(Encoding encoding, string s)
		{
			byte[] sbytes = new byte[encoding.GetByteCount(s)];
			encoding.GetBytes(s, 0, s.Length, sbytes, 0);
			return sbytes;
		}
	}
}
