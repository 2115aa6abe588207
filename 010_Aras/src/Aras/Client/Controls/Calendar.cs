using System;
using System.Drawing;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Aras.Diagnostics;
using Aras.I18NUtils;
using CalendarRes;

namespace Aras.Client.Controls
{
	/// <summary>
	/// The date picker a page hosts: a month calendar with, below it, the "today" link, the time
	/// row and the corporate/local time zone row. Dates cross as neutral strings
	/// (yyyy-MM-ddTHH:mm:ss) in the user's local time zone; while Corporate is chosen, the picked
	/// time is shown and read in corporate time, CorporateToLocalOffset minutes behind local.
	/// </summary>
	[Guid("5F3742DB-2AC4-420a-A68C-96DE4521FD09")]
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.None)]
	public class Calendar : UserControl, ICalendarComIncoming
	{
		private const string NeutralFormat = "yyyy-MM-ddTHH:mm:ss";
		private static readonly string[] NeutralFormats = { NeutralFormat, "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-dd" };

		private MonthCalendar monthCalendar;
		private NowAsLabel nowSection;
		private LinkLabel nowLink;
		private TimeSection timeSection;
		private TimeZoneSection timeZoneSection;

		private string formatStr = "";
		private bool showNow;
		private string todayLabel = "Today:";
		private int corporateToLocalOffset;
		// The minutes added to a local time to show it: minus the offset while Corporate is chosen.
		private int shownShift;
		private Color weekdaysBackColor = SystemColors.Control;
		private Color weekdaysTextColor = SystemColors.ControlText;
		private Color selectingDayBackColor = SystemColors.Highlight;
		private Color borderUpColor = SystemColors.ControlLightLight;
		private Color borderDownColor = SystemColors.ControlDark;

		static Calendar()
		{
			UnhandledErrorHandler.AttachThreadExceptionHandler();
			Application.EnableVisualStyles();
		}

		public Calendar()
		{
			monthCalendar = new MonthCalendar();
			monthCalendar.Location = new Point(1, 1);
			monthCalendar.MaxSelectionCount = 1;
			monthCalendar.ShowToday = false;

			nowSection = new NowAsLabel();
			nowSection.h = 20;
			nowLink = new LinkLabel();
			nowLink.LinkClicked += delegate { Show(DateTime.Now, timeSection.rbTime.Checked); };

			timeSection = new TimeSection();
			timeZoneSection = new TimeZoneSection();
			timeZoneSection.rbLocal.CheckedChanged += delegate { Show(ReadLocal(), timeSection.rbTime.Checked); };

			Controls.Add(monthCalendar);
			Controls.Add(nowLink);
			Controls.Add(timeSection.panel);
			Controls.Add(timeZoneSection.panel);
			FormatStr = "";
		}

		#region methods

		/// <summary>
		/// Shows a neutral date; a time other than midnight also chooses the time. Returns false,
		/// and keeps the date shown, when the string is no neutral date.
		/// </summary>
		public bool SetDate(string date)
		{
			try
			{
				DateTime value;
				if (!DateTime.TryParseExact(date, NeutralFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out value))
				{
					return false;
				}
				Show(value, value.TimeOfDay != TimeSpan.Zero);
				return true;
			}
			catch (Exception error)
			{
				UnhandledErrorHandler.HandleException(error);
				throw;
			}
		}

		/// <summary>
		/// The picked date as a neutral local date; at midnight while no time is chosen.
		/// </summary>
		public string GetDate()
		{
			try
			{
				return ReadLocal().ToString(NeutralFormat, CultureInfo.InvariantCulture);
			}
			catch (Exception error)
			{
				UnhandledErrorHandler.HandleException(error);
				throw;
			}
		}

		/// <summary>
		/// True when the date is written exactly in the format (a date pattern name or a .NET
		/// pattern, read in the current culture).
		/// </summary>
		public bool StrictValidate(string date, string formatStr)
		{
			try
			{
				DateTime value;
				return DateTime.TryParseExact(date, GetPattern(formatStr), CultureInfo.CurrentCulture, DateTimeStyles.None, out value);
			}
			catch (Exception error)
			{
				UnhandledErrorHandler.HandleException(error);
				throw;
			}
		}

		/// <summary>
		/// Reads a date written in the format, or failing that in any form the current culture
		/// reads, and returns it as a neutral date; "" when it is no date.
		/// </summary>
		public string ParseDate(string date, string formatStr)
		{
			try
			{
				DateTime value;
				if (DateTime.TryParseExact(date, GetPattern(formatStr), CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, out value)
					|| DateTime.TryParse(date, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, out value))
				{
					return value.ToString(NeutralFormat, CultureInfo.InvariantCulture);
				}
				return "";
			}
			catch (Exception error)
			{
				UnhandledErrorHandler.HandleException(error);
				throw;
			}
		}

		#endregion

		#region appearance

		public string ShowNow
		{
			get { return ToBoolString(showNow); }
			set
			{
				showNow = ToBool(value);
				PerformLayout();
			}
		}

		/// <summary>
		/// The date pattern (short_date, short_date_time, long_date, long_date_time or a .NET
		/// pattern); a pattern with hours shows the time row, and the time picker takes its time
		/// part.
		/// </summary>
		public string FormatStr
		{
			get { return formatStr; }
			set
			{
				formatStr = value ?? "";
				string datePattern = GetPattern(formatStr);
				string timePattern = GetTimePattern(datePattern);
				if (timePattern != null)
				{
					timeSection.selectedTime.CustomFormat = timePattern;
					datePattern = datePattern.Substring(0, datePattern.Length - timePattern.Length).Trim();
				}
				nowLink.Text = todayLabel + " " + DateTime.Today.ToString(datePattern, CultureInfo.CurrentCulture);
				PerformLayout();
			}
		}

		public string Date
		{
			get { return GetDate(); }
			set { SetDate(value); }
		}

		public string HeadingBackColor
		{
			get { return ColorTranslator.ToHtml(monthCalendar.TitleBackColor); }
			set { monthCalendar.TitleBackColor = ColorTranslator.FromHtml(value); }
		}

		public string HeadingTextColor
		{
			get { return ColorTranslator.ToHtml(monthCalendar.TitleForeColor); }
			set { monthCalendar.TitleForeColor = ColorTranslator.FromHtml(value); }
		}

		/// <summary>
		/// Kept for the host: the month calendar draws the weekday names in the heading colour.
		/// </summary>
		public string WeekdaysBackColor
		{
			get { return ColorTranslator.ToHtml(weekdaysBackColor); }
			set { weekdaysBackColor = ColorTranslator.FromHtml(value); }
		}

		public string WeekdaysTextColor
		{
			get { return ColorTranslator.ToHtml(weekdaysTextColor); }
			set { weekdaysTextColor = ColorTranslator.FromHtml(value); }
		}

		public string ActiveMonthTextColor
		{
			get { return ColorTranslator.ToHtml(monthCalendar.ForeColor); }
			set { monthCalendar.ForeColor = ColorTranslator.FromHtml(value); }
		}

		/// <summary>
		/// Kept for the host: the month calendar marks the picked day in the system colour.
		/// </summary>
		public string SelectingDayBackColor
		{
			get { return ColorTranslator.ToHtml(selectingDayBackColor); }
			set { selectingDayBackColor = ColorTranslator.FromHtml(value); }
		}

		public string InactiveMonthTextColor
		{
			get { return ColorTranslator.ToHtml(monthCalendar.TrailingForeColor); }
			set { monthCalendar.TrailingForeColor = ColorTranslator.FromHtml(value); }
		}

		public string BorderUpColor
		{
			get { return ColorTranslator.ToHtml(borderUpColor); }
			set
			{
				borderUpColor = ColorTranslator.FromHtml(value);
				Invalidate();
			}
		}

		public string BorderDownColor
		{
			get { return ColorTranslator.ToHtml(borderDownColor); }
			set
			{
				borderDownColor = ColorTranslator.FromHtml(value);
				Invalidate();
			}
		}

		public string BackgroundColor
		{
			get { return ColorTranslator.ToHtml(BackColor); }
			set
			{
				BackColor = ColorTranslator.FromHtml(value);
				monthCalendar.BackColor = BackColor;
			}
		}

		#endregion

		#region time zones

		/// <summary>"true" while Corporate is chosen; the date shown keeps its moment.</summary>
		public string SelectCorporateTimeZone
		{
			get { return ToBoolString(timeZoneSection.rbCorporate.Checked); }
			set
			{
				bool corporate = ToBool(value);
				timeZoneSection.rbCorporate.Checked = corporate;
				timeZoneSection.isLocalChecked = !corporate;
			}
		}

		/// <summary>
		/// The minutes to add to a corporate time to get the local one (the server's corporate to
		/// local offset); the time zone row shows while it is not 0.
		/// </summary>
		public string CorporateToLocalOffset
		{
			get { return corporateToLocalOffset.ToString(CultureInfo.InvariantCulture); }
			set
			{
				DateTime local = ReadLocal();
				corporateToLocalOffset = int.Parse(value, NumberStyles.Integer, CultureInfo.InvariantCulture);
				Show(local, timeSection.rbTime.Checked);
				PerformLayout();
			}
		}

		public string CorporateTimeZoneLabel
		{
			get { return timeZoneSection.rbCorporate.Text; }
			set { timeZoneSection.rbCorporate.Text = value; }
		}

		public string LocalTimeZoneLabel
		{
			get { return timeZoneSection.rbLocal.Text; }
			set { timeZoneSection.rbLocal.Text = value; }
		}

		#endregion

		#region time strings

		public string TimeZoneLabel
		{
			get { return timeZoneSection.label.Text; }
			set { timeZoneSection.label.Text = value; }
		}

		public string TimeLabel
		{
			get { return timeSection.label.Text; }
			set { timeSection.label.Text = value; }
		}

		public string TimeNoneLabel
		{
			get { return timeSection.rbNone.Text; }
			set { timeSection.rbNone.Text = value; }
		}

		public string TodayLabel
		{
			get { return todayLabel; }
			set
			{
				todayLabel = value;
				FormatStr = formatStr;
			}
		}

		#endregion

		#region helpers

		/// <summary>
		/// The local moment shown: the picked day plus, when chosen, the picked time moved back
		/// from corporate time.
		/// </summary>
		private DateTime ReadLocal()
		{
			DateTime day = monthCalendar.SelectionStart.Date;
			if (!HasTime)
			{
				return day;
			}
			return day.Add(timeSection.timeValue.TimeOfDay).AddMinutes(-shownShift);
		}

		/// <summary>
		/// Shows a local moment, in corporate time while Corporate is chosen, with or without its
		/// time.
		/// </summary>
		private void Show(DateTime local, bool withTime)
		{
			shownShift = timeZoneSection.isLocalChecked ? 0 : -corporateToLocalOffset;
			DateTime shown = withTime && TimeShown ? local.AddMinutes(shownShift) : local;
			monthCalendar.SetDate(shown.Date);
			timeSection.rbTime.Checked = withTime;
			timeSection.rbNone.Checked = !withTime;
			timeSection.timeValue = shown;
		}

		private bool TimeShown
		{
			get { return GetTimePattern(GetPattern(formatStr)) != null; }
		}

		private bool HasTime
		{
			get { return TimeShown && timeSection.rbTime.Checked; }
		}

		/// <summary>
		/// The .NET pattern for a date pattern name (none gives short_date); any other pattern
		/// is used as it is.
		/// </summary>
		private static string GetPattern(string formatStr)
		{
			DateTimeFormatInfo format = CultureInfo.CurrentCulture.DateTimeFormat;
			if (string.IsNullOrEmpty(formatStr))
			{
				return format.ShortDatePattern;
			}
			if (!Enum.IsDefined(typeof(InnovatorDatePatterns), formatStr))
			{
				return formatStr;
			}
			switch ((InnovatorDatePatterns)Enum.Parse(typeof(InnovatorDatePatterns), formatStr))
			{
				case InnovatorDatePatterns.short_date_time:
					return format.ShortDatePattern + " " + format.ShortTimePattern;
				case InnovatorDatePatterns.long_date:
					return format.LongDatePattern;
				case InnovatorDatePatterns.long_date_time:
					return format.LongDatePattern + " " + format.LongTimePattern;
				default:
					return format.ShortDatePattern;
			}
		}

		/// <summary>The pattern from its hours on, or null when it has no hours.</summary>
		private static string GetTimePattern(string pattern)
		{
			int hours = pattern.IndexOfAny(new char[] { 'h', 'H' });
			return hours < 0 ? null : pattern.Substring(hours);
		}

		private static bool ToBool(string value)
		{
			bool result;
			return bool.TryParse(value, out result) && result;
		}

		private static string ToBoolString(bool value)
		{
			return value ? "true" : "false";
		}

		private int PlaceSection(CalendarAdditionalSection section, Control control, bool visible, int top)
		{
			section.parent = this;
			section.x = monthCalendar.Left;
			section.y = top;
			section.w = ClientSize.Width - 2 * section.x;
			control.SetBounds(section.x, section.y, section.w, section.h);
			control.Visible = visible;
			return visible ? top + section.h : top;
		}

		protected override void OnLayout(LayoutEventArgs e)
		{
			base.OnLayout(e);
			// The base constructor lays out before the sections exist.
			if (timeZoneSection == null)
			{
				return;
			}
			int top = PlaceSection(nowSection, nowLink, showNow, monthCalendar.Bottom + 2);
			top = PlaceSection(timeSection, timeSection.panel, TimeShown, top);
			PlaceSection(timeZoneSection, timeZoneSection.panel, TimeShown && corporateToLocalOffset != 0, top);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
			ControlPaint.DrawBorder(e.Graphics, ClientRectangle,
				borderUpColor, 1, ButtonBorderStyle.Solid, borderUpColor, 1, ButtonBorderStyle.Solid,
				borderDownColor, 1, ButtonBorderStyle.Solid, borderDownColor, 1, ButtonBorderStyle.Solid);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && timeSection != null)
			{
				// The sections' controls leave this one as they go: no layout may run meanwhile.
				SuspendLayout();
				timeSection.Dispose();
				timeZoneSection.Dispose();
			}
			base.Dispose(disposing);
		}

		#endregion
	}
}
