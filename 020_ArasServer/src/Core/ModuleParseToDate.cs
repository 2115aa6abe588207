using System;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Server.Core
{
	/// <summary>
	/// ModuleParseToDate class
	/// </summary>
	public static class ModuleParseToDate
	{
		/// <summary>
		/// Converting string representation of a date and time in current object
		/// </summary>
		/// <param name="dateString">A string representation of a date and time in the CLR format, as specified by this method</param>
		/// <param name="datePattern">The required format of returned date</param>
		/// <returns>A DateTime in the specified pattern and format</returns>
		[SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "parse")]
		public static DateTime parseToDate(string dateString, string datePattern)
		{
			// An empty pattern means month/day/year.
			if (string.IsNullOrEmpty(datePattern))
			{
				datePattern = "MM/dd/yyyy";
			}
			else
			{
				// "a" becomes the .NET AM/PM specifier "tt" and "E" the weekday name "dddd".
				// Replace acts on every occurrence, so a literal 'a' or 'E' in the pattern is
				// changed too.
				datePattern = datePattern.Replace("a", "tt");
				datePattern = datePattern.Replace("E", "dddd");
			}

			// A new DateTimeFormatInfo is invariant, so names of months and days and the AM/PM
			// text are English.
			System.Globalization.DateTimeFormatInfo dtfi = new System.Globalization.DateTimeFormatInfo();

			// Every pattern gets the same value, so DateTime.Parse tries this one pattern
			// whichever standard form it looks for. Parse is not exact and may still accept other
			// layouts.
			dtfi.FullDateTimePattern = datePattern;
			dtfi.LongDatePattern = datePattern;
			dtfi.ShortDatePattern = datePattern;
			dtfi.LongTimePattern = datePattern;
			dtfi.ShortTimePattern = datePattern;

			return DateTime.Parse(dateString, dtfi);
		}

		/// <summary>
		/// Formatting current object to string representation of a date and time
		/// </summary>
		/// <param name="dateTime">DateTime object for parsing to string</param>
		/// <param name="datePattern">The required format of returned date</param>
		/// <returns>String representation of a date and time of current object in the specified pattern and format</returns>
		[SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "parse")]
		public static string parseFromDate(DateTime dateTime, string datePattern)
		{
			// Without a provider, output uses the invariant culture, so it does not depend on the
			// server culture.
			return parseFromDate(dateTime, datePattern, System.Globalization.DateTimeFormatInfo.InvariantInfo);
		}

		/// <summary>
		/// Formatting current object to string representation of a date and time
		/// </summary>
		/// <param name="dateTime">DateTime object for parsing to string</param>
		/// <param name="datePattern">The required format of returned date</param>
		/// <param name="formatProvider">An object that supplies culture-specific formatting information about this string</param>
		/// <returns>String representation of a date and time of current object in the specified pattern and format</returns>
		[SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "parse")]
		public static string parseFromDate(DateTime dateTime, string datePattern, System.IFormatProvider formatProvider)
		{
			if (formatProvider == null)
			{
				throw new ArgumentNullException("formatProvider");
			}

			string result = dateTime.ToString(datePattern, formatProvider);

			return result;
		}

	}
}
