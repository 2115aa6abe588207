/*
 * Declares two dispatch interfaces for script: one toggles whether a control accepts drops, and
 * the other is an event source that delivers drag enter, over, drop and leave notifications with
 * the Windows Forms event arguments.
 */
using System;
using System.Drawing.Design;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace Aras.Client.Controls
{
    #region IDragControlComIncoming definition
    [Guid("2ADEA584-9519-4FAF-ACAD-1121D3A6CD29"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface IDragControlComIncoming
    {
        bool AllowDrop
        {
            get;
            set;
        }
    }

    [Guid("A59B958D-B363-454b-88AA-BE8626A131FB"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface IDragControlComEvents
    {
        /// <summary>
        /// The DispIds are fixed so late-bound sinks match handlers by id; renumbering them would
        /// disconnect existing handlers.
        /// </summary>
        [DispId(0x60020000)]
        void DragEnter(object sender, DragEventArgs e);
        [DispId(0x60020001)]
        void DragOver(object sender, DragEventArgs e);
        [DispId(0x60020002)]
        void DragDrop(object sender, DragEventArgs e);
        [DispId(0x60020003)]
        void DragLeave(object sender, EventArgs e);
    }

    #endregion
}
