using System;
using System.Globalization;
using System.Xml;
using Aras.I18NUtils;

namespace Aras.IOM
{
	/// <summary>
	/// The user's locale, language and time zone, as the server reports them in the ValidateUser
	/// result (Result/i18nsessioncontext), and conversions between neutral values (dates as
	/// yyyy-MM-ddTHH:mm:ss in the session's time zone, invariant numbers) and the user's forms.
	/// </summary>
	public class I18NSessionContext
	{
		private const string NeutralFormat = "yyyy-MM-ddTHH:mm:ss";
		private readonly IServerConnection serverConnection;
		private XmlNode context;

		internal I18NSessionContext(IServerConnection serverConnection)
		{
			this.serverConnection = serverConnection;
		}

		private string GetValue(string name)
		{
			if (context == null)
			{
				XmlDocument result = Item.CreateXmlDocument();
				string xml = serverConnection.GetValidateUserXmlResult();
				if (!string.IsNullOrEmpty(xml))
					result.LoadXml(xml);
				context = result.SelectSingleNode("//i18nsessioncontext") ?? result;
			}
			XmlNode value = context.SelectSingleNode(name);
			return value == null ? "" : value.InnerText;
		}

		/// <summary>The locale code, for example en-US or fi.</summary>
		public string GetLocale()
		{
			return GetValue("locale");
		}

		public string GetLanguageCode()
		{
			return GetValue("language_code");
		}

		/// <summary>The session's time zone name; null when the server gives none (neutral is UTC).</summary>
		public string GetTimeZone()
		{
			string timeZone = GetValue("time_zone");
			return timeZone.Length == 0 ? null : timeZone;
		}

		private CultureInfo GetCulture()
		{
			string locale = GetLocale();
			try
			{
				return locale.Length == 0 ? CultureInfo.CurrentCulture : CultureInfo.GetCultureInfo(locale);
			}
			catch (CultureNotFoundException)
			{
				return CultureInfo.CurrentCulture;
			}
		}

		/// <summary>
		/// The locale's .NET pattern for a named date pattern (short_date, short_date_time,
		/// long_date, long_date_time; none gives short_date); any other pattern is returned as it is.
		/// </summary>
		public string GetUIDatePattern(string innovatorDatePattern)
		{
			DateTimeFormatInfo format = GetCulture().DateTimeFormat;
			switch (innovatorDatePattern ?? "")
			{
				case "":
				case "short_date":
					return format.ShortDatePattern;
				case "short_date_time":
					return format.ShortDatePattern + " " + format.ShortTimePattern;
				case "long_date":
					return format.LongDatePattern;
				case "long_date_time":
					return format.LongDatePattern + " " + format.LongTimePattern;
				default:
					return innovatorDatePattern;
			}
		}

		/// <summary>
		/// A neutral value in the user's form: a date in the datePattern (see GetUIDatePattern),
		/// a float, decimal or integer in the locale's number format; other values stay as they are.
		/// </summary>
		public string ConvertFromNeutral(string neutralValue, string dataType, string datePattern)
		{
			if (string.IsNullOrEmpty(neutralValue))
				return neutralValue;
			CultureInfo culture = GetCulture();
			switch (dataType)
			{
				case "date":
					DateTime date = DateTime.ParseExact(neutralValue, new[] { NeutralFormat, "yyyy-MM-dd" }, CultureInfo.InvariantCulture, DateTimeStyles.None);
					return date.ToString(GetUIDatePattern(datePattern), culture);
				case "float":
				case "decimal":
				case "integer":
					decimal number;
					if (decimal.TryParse(neutralValue, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
						return number.ToString(culture);
					return double.Parse(neutralValue, NumberStyles.Float, CultureInfo.InvariantCulture).ToString(culture);
				default:
					return neutralValue;
			}
		}

		/// <summary>A UTC date written in pattern, as a neutral date in the session's time zone.</summary>
		public string ConvertUtcDateTimeToNeutral(string utcValue, string utcPattern)
		{
			DateTime utc = DateTime.ParseExact(utcValue, utcPattern, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
			return DateTimeConverter.ToLocalString(GetTimeZone(), utc);
		}

		/// <summary>A neutral date in the session's time zone, as UTC written in utcPattern.</summary>
		public string ConvertNeutralToUtcDateTime(string neutralValue, string utcPattern)
		{
			return DateTimeConverter.ParseFromLocal(GetTimeZone(), neutralValue).ToString(utcPattern, CultureInfo.InvariantCulture);
		}
	}
}
