/*
 * Declares the splash screen's event interface, which raises OnTimeInterval under a fixed DispId,
 * and the interface script calls to set the interval and progress values, show the screen, set its
 * bounds and message text, and close it. When closing, the caller may leave out the dueTime
 * argument.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Aras.Client.Controls
{
    #region ISplashScreenComEvents
    [Guid("0258DD27-D3F2-4791-8DD6-4942CA92BF6D"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface ISplashScreenComEvents
    {
        [DispId(0x60020000)]
        void OnTimeInterval();
    }
    #endregion

    #region ISplashScreenComIncoming
    [Guid("55905D6A-FA2A-42a5-97E4-FC27B3596DBE"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface ISplashScreenComIncoming
    {
        int IntervalLength { get; set; }
        int MaximumProgressValue { get; set; }
        int CurrentProgressValue { get; set; }
        void ShowSplashScreen();
        void SetBounds(int left, int top, int width, int height);
        void CloseSplashScreen([Optional]object dueTime);
        void SetSubscriptionMessage(string message);
    }
    #endregion
}
