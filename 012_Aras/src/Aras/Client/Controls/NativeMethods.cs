/*
 * Win32 imports the dialog hook uses to find dialog items, reparent the panel, measure windows and
 * read a pixel from a device context.
 */
using System;
using System.Runtime.InteropServices;

namespace Aras.Client.Controls
{
    static class NativeMethods
    {
        [DllImport("User32.dll", CharSet = CharSet.Unicode)]
        public static extern IntPtr GetDlgItem(IntPtr hWndDlg, short Id);

        [DllImport("User32.dll", CharSet = CharSet.Unicode)]
        public static extern IntPtr SetParent(IntPtr hWndChild, IntPtr hWndNewParent);


        /// <summary>
        /// Each GetDC call in the hook is paired with ReleaseDC on the same window.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern IntPtr GetDC(IntPtr hWnd);
        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern int ReleaseDC(IntPtr hWnd, IntPtr hdc);
        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern int GetWindowRect(IntPtr hWnd, ref RECT rc);
        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern int GetClientRect(IntPtr hWnd, ref RECT rc);
        [DllImport("gdi32.dll", CharSet = CharSet.Unicode)]
        public static extern int GetPixel(IntPtr hdc, int x, int y);
    }
}
