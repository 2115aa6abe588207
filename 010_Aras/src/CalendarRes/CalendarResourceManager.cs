/*
 * Looks up localized calendar strings by key from the Calendar.CalendarStrings resources embedded
 * in this assembly, using the current UI culture.
 */
using System.Resources;
using System.Reflection;

namespace CalendarRes
{
	internal static class CalendarResourceManager
	{
		private static ResourceManager _resourceManager = new ResourceManager("Calendar.CalendarStrings", typeof(CalendarResourceManager).Assembly);

		public static string GetString(string str)
		{
			return _resourceManager.GetString(str);
		}
	}
}
