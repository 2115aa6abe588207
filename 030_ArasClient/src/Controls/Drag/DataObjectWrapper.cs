using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Aras.Client.Controls.Drag
{
    /// <summary>
    /// COM-visible DataObject that exposes the dragged data to COM clients. ClassInterface None
    /// means they reach it only through IDataObjectWrapperComIncoming.
    /// </summary>
    [ComVisible(true), Guid("6A21B8D5-7B08-4737-88FB-7DD705F750D5"), ClassInterface(ClassInterfaceType.None)]
    public class DataObjectWrapper : DataObject, IDataObjectWrapperComIncoming
    {
        public DataObjectWrapper(DragEventArgs drgevent)
            : base(drgevent.Data)
        {
        }

        /// <summary>
        /// The control the drag is over; the data is the same.
        /// </summary>
        public DataObjectWrapper(DragEventArgs drgevent, Control control)
            : this(drgevent)
        {
        }
    }
}
