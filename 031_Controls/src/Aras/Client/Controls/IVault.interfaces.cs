using System;
using System.Runtime.InteropServices;
using System.Security;

namespace Aras.Client.Controls
{
    internal static class NativeMethods

    {
        // SHBrowseForFolder
        internal const int BIF_NEWDIALOGSTYLE = 64;
        internal const int BIF_USENEWUI = 80;

        // BROWSEINFO
        internal struct BROWSEINFO
        {
            internal IntPtr hwndOwner;
            internal IntPtr pidlRoot;
            internal IntPtr pszDisplayName;
            internal string lpszTitle;
            internal int ulFlags;
            internal BrowseCallbackProc lpfn;
            internal IntPtr lParam;
            internal int iImage;
        } // BROWSEINFO

        // ShellExecute 
        internal enum ShowCommands : int
        {
            /// <summary>
            /// Hides the window and activates another window.
            /// </summary> 
            SW_HIDE = 0,
            /// <summary>
            /// Activates and displays a window.
            /// </summary>
            SW_SHOWNORMAL = 1,
            /// <summary>
            /// Activates and displays a window.
            /// </summary>
            SW_NORMAL = 1,
            /// <summary>
            /// Activates the window and displays it as a minimized window.
            /// </summary> 
            SW_SHOWMINIMIZED = 2,
            /// <summary>
            /// Activates the window and displays it as a maximized window.
            /// </summary>
            SW_SHOWMAXIMIZED = 3,
            ///<summary>
            ///Activates the window and displays it as a maximized window.
            /// </summary> 
            SW_MAXIMIZE = 3,
            ///<summary>
            /// Displays a window in its most recent size and position. 
            /// This value is similar to SW_SHOWNOACTIVATE, except 
            /// the window is not actived.
            /// </summary>
            SW_SHOWNOACTIVATE = 4,
            /// <summary>
            /// Activates the window and displays it in its current size 
            /// and position.
            /// </summary>
            SW_SHOW = 5,
            /// <summary>
            /// Minimizes the specified window and activates the next 
            /// top-level window in the Z order.
            /// </summary>
            SW_MINIMIZE = 6,
            /// <summary>
            /// Displays the window as a minimized window. This value is 
            /// similar to SW_SHOWMINIMIZED, except the window is not 
            /// activated.
            /// </summary>
            SW_SHOWMINNOACTIVE = 7,
            /// <summary> 
            /// Displays the window in its current size and position. This 
            /// value is similar to SW_SHOW, except the window is not 
            /// activated.
            /// </summary>
            SW_SHOWNA = 8,
            /// <summary>
            /// Activates and displays the window. If the window is 
            /// minimized or maximized, Windows restores it to its 
            /// original size and position. An application should specify 
            /// this flag when restoring a minimized window.
            /// </summary>
            SW_RESTORE = 9,
            /// <summary>
            /// Sets the show state based on the SW_* value specified in the 
            /// STARTUPINFO structure passed to the CreateProcess function by 
            /// the program that started the application.
            /// </summary>
            SW_SHOWDEFAULT = 10,
            /// <summary>
            ///  Windows 2000/XP: Minimizes a window, even if the thread 
            /// that owns the window is not responding. This flag should only 
            /// be used when minimizing windows from a different thread.
            /// </summary>
            SW_FORCEMINIMIZE = 11,
            SW_MAX = 11
        }

        //Methods
        [DllImport("user32.dll", ExactSpelling = true, CharSet = CharSet.Auto)]
        internal static extern IntPtr GetForegroundWindow();

        [DllImport("shell32.dll")]
        internal static extern IntPtr ShellExecute(IntPtr hwnd,
           string lpOperation, string lpFile, string lpParameters,
           string lpDirectory, ShowCommands nShowCmd);

        [DllImport("ieframe.dll", PreserveSig = false)]
        internal static extern void IEIsProtectedModeProcess(out bool pbResult);
        [DllImport("ieframe.dll", PreserveSig = false)]
        internal static extern void IEGetWriteableFolderPath(byte[] clsidFolderID,
            [MarshalAs(UnmanagedType.LPWStr)] out string lppwstrPath);

        [DllImport("user32.dll", CharSet = CharSet.Auto)]
        internal static extern IntPtr SendMessage(HandleRef hWnd, uint msg,
            IntPtr wParam, IntPtr lParam);

        [DllImport("shell32.dll", CharSet = CharSet.Auto)]
        internal static extern bool SHGetPathFromIDList(IntPtr pidl, IntPtr pszPath);

        [DllImport("shell32.dll")]
        internal static extern int SHGetSpecialFolderLocation(IntPtr hwnd,
            int csidl, ref IntPtr ppidl);

        [DllImport("shell32.dll")]
        internal static extern IntPtr SHBrowseForFolder(ref BROWSEINFO lpbi);

        [DllImport("shell32.dll")]
        internal static extern int SHGetMalloc(out IntPtr hObject);
        [DllImport("shell32.dll")]
        internal static extern int SHGetMalloc([Out, MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.Interface, SizeParamIndex = 0)] IMalloc[] ppMalloc);

    }

    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("00000002-0000-0000-c000-000000000046"), SuppressUnmanagedCodeSecurity]
    internal interface IMalloc
    {
        [PreserveSig]
        IntPtr Alloc(int cb);
        [PreserveSig]
        void Free(IntPtr pv);
        [PreserveSig]
        IntPtr Realloc(IntPtr pv, int cb);
        [PreserveSig]
        int GetSize(IntPtr pv);
        [PreserveSig]
        int DidAlloc(IntPtr pv);
        [PreserveSig]
        void HeapMinimize();
    }

    internal delegate int BrowseCallbackProc(IntPtr hwnd, int msg, IntPtr lParam, IntPtr lpData);
}
