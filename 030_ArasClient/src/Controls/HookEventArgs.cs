using System;

namespace Aras.Client.Controls
{
    /// <summary>
    /// The hook callback's arguments, handed to HookInvoked handlers.
    /// </summary>
    public class HookEventArgs : EventArgs
    {
        public int HookCode { get; set; }
        public IntPtr WParam { get; set; }
        public IntPtr LParam { get; set; }
    }
}
