/*
 * P/Invoke declarations for reading a window's class, enumerating child windows, finding the
 * process that owns a window, and telling WinINet its settings changed. Only GetWindowProcessId
 * wraps its call in managed code.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Aras.Innovator
{
	internal enum InternetOptionsToSetOrQuery
	{
		/// <summary>
		/// 39 is the WinINet option that makes it reread its settings.
		/// </summary>
		INTERNET_OPTION_SETTINGS_CHANGED = 39
	}

	internal static class UnsafeNativeMethods
	{
		/// <summary>
		/// Return true to go on to the next child window, or false to stop the enumeration.
		/// </summary>
		internal delegate bool EnumChildProc(IntPtr hwnd, IntPtr lParam);

		[DllImport("user32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
		internal static extern uint RealGetWindowClass(IntPtr hwnd, StringBuilder pszType, uint cchType);

		[DllImport("user32.dll")]
		[return: MarshalAs(UnmanagedType.Bool)]
		internal static extern bool EnumChildWindows(IntPtr hWndParent, EnumChildProc lpEnumFunc, IntPtr lParam);

		[DllImport("user32.dll", SetLastError = true)]
		private static extern uint GetWindowThreadProcessId(IntPtr hWnd, out int lpdwProcessId);

		[DllImport("wininet.dll", SetLastError = true)]
		[return: MarshalAs(UnmanagedType.Bool)]
		internal static extern bool InternetSetOption(IntPtr hInternet, InternetOptionsToSetOrQuery dwOption, byte[] lpBuffer, int dwBufferLength);

		/// <summary>Id of the process that owns the window.</summary>
		internal static int GetWindowProcessId(IntPtr hwnd)
		{
			int processId;
			// The thread id that the call returns is discarded, and only the process id is kept.
			GetWindowThreadProcessId(hwnd, out processId);
			return processId;
		}
	}
}
