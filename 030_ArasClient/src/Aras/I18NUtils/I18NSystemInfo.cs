/*
 * Exposes the current thread's culture and UI culture, the local time zone's ID, and a call that
 * clears cached data of the current culture, all as static internal members.
 */
using System;
using System.Globalization;
using System.Threading;

namespace Aras.I18NUtils
{
    internal static class I18NSystemInfo
    {
        internal static void ClearCachedData()
        {
            CultureInfo.CurrentCulture.ClearCachedData();
        }

        internal static CultureInfo CurrentCulture
        {
            get { return Thread.CurrentThread.CurrentCulture; }
        }

        internal static CultureInfo CurrentUICulture
        {
            get { return Thread.CurrentThread.CurrentUICulture; }
        }

        internal static string CurrentTimeZoneName
        {
            get { return TimeZoneInfo.Local.Id; }
        }
    }
}
