/*
 * Declares the dispatch interface through which script shows a Caps Lock balloon, hides it, or
 * moves it to a position.
 */
using System;
using System.Runtime.InteropServices;

namespace Aras.Client.Controls
{
    #region Balloon public interface
    [Guid("A9765466-B3A5-4091-BB1F-9CDE554CC5AA"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface IBalloonComIncoming
    {
        void DisplayIfCapsLockOn();
        void HideBalloon();
        void SetPosition(int left, int top);
    }
    #endregion
}
