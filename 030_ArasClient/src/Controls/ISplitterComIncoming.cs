/*
 * Declares a splitter's event interface, which reports drag movement as x and y deltas and then a
 * finish notification. Also declares its incoming interface, which exposes only the orientation
 * flag.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace Aras.Client.Controls
{
    #region ISplitterComEvents
    [Guid("4547F39F-D4C2-40f8-B723-4A8239CE2F93"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface ISplitterComEvents
    {
        /// <summary>
        /// The events carry plain int deltas under fixed DispIds, so script sinks bind to them by
        /// id.
        /// </summary>
        [DispId(0x60020000)]
        void OnDrag(int deltaX, int deltaY);
        [DispId(0x60020001)]
        void OnDragFinish();
    }
    #endregion

    #region ISplitterComIncoming
    [Guid("B876C808-BB16-410a-8589-946B44563E50"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface ISplitterComIncoming
    {
        bool HorizontalOrientation
        {
            get;
            set;
        }

    }
    #endregion
}
