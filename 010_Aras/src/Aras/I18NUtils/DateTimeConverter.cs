using System;
using System.Globalization;
using TimeZoneConverter;

namespace Aras.I18NUtils
{
	/// <summary>
	/// Converts between UTC and the neutral date string (yyyy-MM-ddTHH:mm:ss) of a time zone's
	/// local time. A zone is named by its Windows or its IANA id; with no name (null or empty) the
	/// string is UTC itself.
	/// </summary>
	public class DateTimeConverter
	{
		private const string NeutralFormat = "yyyy-MM-ddTHH:mm:ss";
		private static readonly string[] ParseFormats = { NeutralFormat, "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd" };

		protected DateTimeConverter()
		{
		}

		public static bool HasTimeZone(string timeZoneName)
		{
			TimeZoneInfo timeZone;
			return TZConvert.TryGetTimeZoneInfo(timeZoneName, out timeZone);
		}

		/// <summary>
		/// Reads a neutral date string as the zone's local time and returns it in UTC. A string in
		/// another form throws FormatException.
		/// </summary>
		public static DateTime ParseFromLocal(string timeZoneName, string localDateTime)
		{
			DateTime local = DateTime.ParseExact(localDateTime, ParseFormats, CultureInfo.InvariantCulture, DateTimeStyles.None);
			return TimeZoneInfo.ConvertTimeToUtc(local, GetTimeZone(timeZoneName));
		}

		/// <summary>
		/// Writes a UTC time (an unspecified kind counts as UTC) as the zone's local time.
		/// </summary>
		public static string ToLocalString(string timeZoneName, DateTime utcDateTime)
		{
			DateTime utc = utcDateTime.Kind == DateTimeKind.Local ? utcDateTime.ToUniversalTime() : DateTime.SpecifyKind(utcDateTime, DateTimeKind.Utc);
			return TimeZoneInfo.ConvertTimeFromUtc(utc, GetTimeZone(timeZoneName)).ToString(NeutralFormat, CultureInfo.InvariantCulture);
		}

		/// <summary>
		/// The minutes to add to a time of the first zone to get the same moment in the second,
		/// at the given UTC time (daylight saving counts).
		/// </summary>
		public static int OffsetBetweenTimeZones(string fromTimeZoneName, string toTimeZoneName, DateTime utcDateTime)
		{
			DateTime utc = DateTime.SpecifyKind(utcDateTime, DateTimeKind.Utc);
			TimeSpan offset = GetTimeZone(toTimeZoneName).GetUtcOffset(utc) - GetTimeZone(fromTimeZoneName).GetUtcOffset(utc);
			return (int)offset.TotalMinutes;
		}

		private static TimeZoneInfo GetTimeZone(string timeZoneName)
		{
			return string.IsNullOrEmpty(timeZoneName) ? TimeZoneInfo.Utc : TZConvert.GetTimeZoneInfo(timeZoneName);
		}
	}
}
