using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Aras.Client.Controls
{
    /// <summary>
    /// The structure browser's pop-up menu as script fills it.
    /// </summary>
    [ComVisible(true)]
    [Guid("E68C8EB9-6CF8-4BFE-874E-C24BFC50BFC9")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IContextMenuWrapperComIncoming
    {
        void Add(string id, string label);
        void RemoveAll();
    }

    /// <summary>
    /// Items get the id as their name, which the click handler hands to the page.
    /// </summary>
    [ComVisible(true)]
    [Guid("5966A3EF-E335-483A-B380-D6DA92446901")]
    [ClassInterface(ClassInterfaceType.None)]
    public class ContextMenuWrapper : IContextMenuWrapperComIncoming
    {
        private readonly ContextMenuStrip menu;
        private readonly EventHandler onClick;

        public ContextMenuWrapper(ContextMenuStrip menu, EventHandler onClick)
        {
            this.menu = menu;
            this.onClick = onClick;
        }

        public void Add(string id, string label)
        {
            menu.Items.Add(label, null, onClick).Name = id;
        }

        public void RemoveAll()
        {
            menu.Items.Clear();
        }
    }
}
