/*
 * Turns a browser code into a BrowserType and picks CSS class names for input images by browser
 * type. IE gets its own classes, and every other type shares one set.
 */
using System;
using System.Web;

namespace Models.Helpers
{
	public static class BrowserHelper
	{
		/// <summary>
		/// For example, (IE, true) gives "sys_f_input_image_ie sys_f_input_image_calendar_ie",
		/// while FF or Unknown with false gives "sys_f_input_image_ff".
		/// </summary>
		public static string GetClassForInputImage(BrowserType browserType, bool isCalendar)
		{
			if (browserType == BrowserType.IE)
				return "sys_f_input_image_ie" + (isCalendar ? " sys_f_input_image_calendar_ie" : string.Empty);
			return "sys_f_input_image_ff" + (isCalendar ? " sys_f_input_image_calendar_ff" : string.Empty);
		}

		public static BrowserType ToBrowserType(string browserCode)
		{
			if (browserCode == null)
				throw new ArgumentNullException("browserCode");
			// Matching ignores case, so "ie" and "Ff" are recognized; any other non-null code
			// becomes Unknown.
			switch (browserCode.ToUpperInvariant())
			{
				case "IE":
					return BrowserType.IE;
				case "FF":
					return BrowserType.FF;
				default:
					return BrowserType.Unknown;
			}
		}
	}
}
