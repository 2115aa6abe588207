// Stand-in for the browser's InternetExplorer.Application COM class (shdocvw.dll, Internet
// Explorer). There is no browser here: creating one fails as it does on a machine where the class
// is not registered (COMException, REGDB_E_CLASSNOTREG), so no instance and no window ever exists.
using System.Runtime.InteropServices;

namespace SHDocVW
{
    public class InternetExplorerClass : IWebBrowser2
    {
        private const int REGDB_E_CLASSNOTREG = unchecked((int)0x80040154);

        public InternetExplorerClass()
        {
            throw NotRegistered();
        }

        private static COMException NotRegistered()
        {
            return new COMException("Class not registered: InternetExplorer.Application (no Internet Explorer on this host)", REGDB_E_CLASSNOTREG);
        }

        /// <summary>
        /// Each member throws the same COMException, where the real properties and methods read or
        /// change the browser window; construction already throws, so no instance ever reaches
        /// them.
        /// </summary>
        public string LocationURL { get { throw NotRegistered(); } }
        public int HWND { get { throw NotRegistered(); } }
        public bool Visible { get { throw NotRegistered(); } }
        public bool RegisterAsDropTarget { get { throw NotRegistered(); } set { throw NotRegistered(); } }
        public bool FullScreen { get { throw NotRegistered(); } set { throw NotRegistered(); } }
        public bool MenuBar { get { throw NotRegistered(); } set { throw NotRegistered(); } }
        public bool Resizable { get { throw NotRegistered(); } set { throw NotRegistered(); } }
        public bool StatusBar { get { throw NotRegistered(); } set { throw NotRegistered(); } }
        public int ToolBar { get { throw NotRegistered(); } set { throw NotRegistered(); } }
        public int Left { get { throw NotRegistered(); } set { throw NotRegistered(); } }
        public int Top { get { throw NotRegistered(); } set { throw NotRegistered(); } }
        public int Width { get { throw NotRegistered(); } set { throw NotRegistered(); } }
        public int Height { get { throw NotRegistered(); } set { throw NotRegistered(); } }

        public void PutProperty(string property, object value) { throw NotRegistered(); }
        public void Navigate(string url, ref object flags, ref object targetFrameName, ref object postData, ref object headers) { throw NotRegistered(); }
        public void Quit() { throw NotRegistered(); }
    }
}
