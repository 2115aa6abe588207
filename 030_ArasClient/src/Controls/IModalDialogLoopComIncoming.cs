/*
 * Declares the dispatch interface script uses to start a modal dialog loop, break out of it, and
 * synchronize with it.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace Aras.Client.Controls
{
    [Guid("FF0CACB2-1A76-40f2-A45C-A62739B63571"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface IModalDialogLoopComIncoming
    {
        void StartLoop();
        void Break();
        void Synchronize();
    }
}
