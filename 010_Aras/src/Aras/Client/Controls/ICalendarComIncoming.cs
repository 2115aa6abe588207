/*
 * Declares the dispatch-only COM interface through which a COM client drives the calendar control:
 * setting and reading the date, validating and parsing date text against a format string, and
 * getting or setting appearance colors, time-zone settings and label text. Every value crosses as
 * a string, including colors and offsets, so the implementing class must convert them itself.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Aras.Client.Controls
{
	/// <summary>
	/// InterfaceIsIDispatch exposes the members only through late-bound IDispatch calls, so script
	/// clients call them by name; the fixed Guid gives the interface a stable COM identity.
	/// </summary>
	[ComVisible(true)]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	[Guid("8987A2F0-0F36-44ea-8BC1-94BCDA3DA566")]
	public interface ICalendarComIncoming
	{

		#region methods

		bool SetDate(string date);

		string GetDate();

		bool StrictValidate(string date, string formatStr);

		string ParseDate(string date, string formatStr);

		#endregion   methods

		#region Get/Set appearance


			#region showNow
			string ShowNow { get; set; }
			#endregion

			#region FormatStr
			string FormatStr { get; set; }
			#endregion

			#region Date
			string Date { get; set; }
			#endregion

			#region colors

			#region headingColor
			string HeadingBackColor { get; set; }
			string HeadingTextColor { get; set; }
			#endregion

			#region weekdaysColor
			string WeekdaysBackColor { get; set; }
			string WeekdaysTextColor { get; set; }
			#endregion

			#region datesColor
			string ActiveMonthTextColor { get; set; }
			string SelectingDayBackColor { get; set; }
			string InactiveMonthTextColor { get; set; }
			#endregion

			#region borderColor
			string BorderUpColor  { get; set; }
			string BorderDownColor  { get; set; }
			string BackgroundColor { get; set; }
			#endregion
			#endregion

			#region timeZones
			string SelectCorporateTimeZone { get; set; }
			string CorporateToLocalOffset  { get; set; }
			string CorporateTimeZoneLabel  { get; set; }
			string LocalTimeZoneLabel  { get; set; }
			#endregion

			#region time strings
			string TimeZoneLabel { get; set; }
			string TimeLabel { get; set; }
			string TimeNoneLabel { get; set; }
			string TodayLabel { get; set; }
			#endregion

		#endregion
	}
}
