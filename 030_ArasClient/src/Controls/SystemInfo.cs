/*
 * Gives COM scripts the session's cultures and time zone name. Each member forwards to the static
 * I18NSystemInfo, so every instance reads the same values, and ClearCachedData acts for all of
 * them.
 */
using System.Globalization;
using System.Runtime.InteropServices;
using Aras.I18NUtils;

namespace Aras.Client.Controls
{
    /// <summary>
    /// Script view of the regional settings of the user's session.
    /// </summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class SystemInfo : ISystemInfoComIncoming
    {
        public void ClearCachedData()
        {
            I18NSystemInfo.ClearCachedData();
        }

        public CultureInfo CurrentCulture
        {
            get { return I18NSystemInfo.CurrentCulture; }
        }

        public CultureInfo CurrentUICulture
        {
            get { return I18NSystemInfo.CurrentUICulture; }
        }

        public string CurrentTimeZoneName
        {
            get { return I18NSystemInfo.CurrentTimeZoneName; }
        }
    }
}
