using TimeZoneConverter;

namespace Aras.Client.Core
{
    /// <summary>
    /// Maps time zone names between Windows ids and Olson (IANA) ids with the TimeZoneConverter
    /// tables; an unknown name throws InvalidTimeZoneException.
    /// </summary>
    public class TimeZoneMapping
    {
        public string GetOlsonTimeZone(string windowsTimeZoneName)
        {
            return TZConvert.WindowsToIana(windowsTimeZoneName);
        }

        public string GetWindowsTimeZone(string olsonTimeZoneName)
        {
            return TZConvert.IanaToWindows(olsonTimeZoneName);
        }
    }
}
