using System;
using System.Drawing;

namespace Aras.Client.Controls
{
    /// <summary>
    /// Raised by a task once its bar is drawn, so the tasks that follow it can draw their links.
    /// </summary>
    internal class OnDrawEventArgs : EventArgs
    {
        internal Graphics Graphics;
        internal Rectangle Bound;
        internal object Sender;
    }

    internal delegate void OnDrawHandler(Task sender, OnDrawEventArgs e);

    public delegate void OnStartHandler();
}
