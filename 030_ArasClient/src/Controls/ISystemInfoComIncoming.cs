/*
 * Gives COM script callers, over IDispatch, the current culture, the current UI culture and the
 * time zone name, along with a call that clears cached data.
 */
namespace Aras.Client.Controls
{
    using System.Runtime.InteropServices;
    using System.Globalization;

    [Guid("FC37C314-BA0B-492c-87E1-309C2B6D796B")]
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ISystemInfoComIncoming
    {
        void ClearCachedData();

        CultureInfo CurrentCulture{ get; }

        CultureInfo CurrentUICulture{ get; }

        string CurrentTimeZoneName { get; }
    }
}
