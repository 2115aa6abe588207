// Stand-in for the browser's event-source interfaces DWebBrowserEvents2_Event and
// DShellWindowsEvents_Event (shdocvw.dll, Internet Explorer): the events that 019's event
// providers offer. Their delegate types are declared in 019's SHDocVW file, so this file is
// compiled into 019's project (Aras.Innovator.IEClient.csproj), not into Interop.SHDocVw.
namespace SHDocVW
{
    public interface DWebBrowserEvents2_Event
    {
        event DWebBrowserEvents2StatusTextChangeEventHandler StatusTextChange;
        event DWebBrowserEvents2PropertyChangeEventHandler PropertyChange;
    }

    public interface DShellWindowsEvents_Event
    {
        event DShellWindowsEventsWindowRegisteredEventHandler WindowRegistered;
        event DShellWindowsEventsWindowRevokedEventHandler WindowRevoked;
    }
}
