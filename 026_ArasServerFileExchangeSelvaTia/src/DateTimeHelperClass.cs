/*
 * Gives the current UTC time as whole milliseconds since the Unix epoch, dropping any fraction.
 */
using System;

namespace Aras.Server.FileExchange.SelvaTia
{
	static class DateTimeHelperClass
	{
		private static readonly DateTime Jan1St1970 =
		    new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

		public static long CurrentUnixTimeMillis()
		{
			return (long)(DateTime.UtcNow - Jan1St1970).TotalMilliseconds;
		}
	}
}
