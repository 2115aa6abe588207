/*
 * Wraps Windows hooks installed on one thread. The keyboard hook swallows keys listed in
 * DisabledKeys; the mouse hook watches clicks outside a given window. Each constructor picks the
 * hook type and callback and records the target thread. Install registers that callback,
 * InstallFocusHook adds a WH_CALLWNDPROC hook, and Uninstall removes both. In FilterMouseInput, a
 * qualifying click raises HookInvoked while startFiltering is set. Any focus message that
 * FilterFocusChanges sees during that time sets isFocusChanged, and the click is then swallowed.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Reflection;

namespace Aras.Client.Controls
{
	/*
	 * Windows hook class.
	 * 
	 * By default, it creates WH_KEYBOARD and FilterKeyboardInput.
	 * 
	 * However, one can set to filter "own" keyboard input or really process ID,
	 * e.g. process ID of other application.
	 * */
	internal class LocalWindowsHook : IDisposable
	{
		#region Member variables

		/// <summary>
		/// Kept in a field so the delegate stays reachable for as long as native code may call it.
		/// </summary>
		internal HookFocusProc focusFilterFunc;

		/// <summary>
		/// Same reason as focusFilterFunc. The constructor chooses which filter method this points
		/// to.
		/// </summary>
		internal HookProc m_filterFunc = null;
		internal int m_procId = 0;
		internal bool m_is_procId_installed = false;
		internal NativeStructures.HookType m_hookType = NativeStructures.HookType.WH_KEYBOARD;
		/// <summary>
		/// Handle from Install, passed to CallNextHookEx by every filter and released in Uninstall.
		/// </summary>
		internal IntPtr m_hhook = IntPtr.Zero;
		internal IntPtr focusHook = IntPtr.Zero;
		/// <summary>
		/// Checked in order by FilterKeyboardInput; the first match swallows the key.
		/// </summary>
		internal List<DisabledKey> DisabledKeys = new List<DisabledKey>();
		internal IntPtr topParenthWnd = IntPtr.Zero;
		
		/// <summary>
		/// Root window of the first clicked window seen by FilterMouseInput. It is not updated
		/// afterwards, and FilterFocusChanges ignores messages for its children.
		/// </summary>
		internal IntPtr ancestorRootWnd = IntPtr.Zero;
		internal IntPtr currenthWnd = IntPtr.Zero;

		/// <summary>
		/// Window last under the mouse while clicks are not hidden. Later clicks inside it pass
		/// through.
		/// </summary>
		private IntPtr currentElementHwnd = IntPtr.Zero;

		internal bool toHideMouseInput;
		private object checkFunctionInScriptImplementation;
		private string objectName = "";

		private const Int32 WM_LBUTTONDOWN = 0x0201;
		private const Int32 WM_RBUTTONDOWN = 0x0204;

		#endregion

		// Defines the event that will be invoked when the hook is invoked  
		internal event HookEventHandler HookInvoked;

		/// <summary>
		/// Raises the <see cref="HookInvoked"/> event
		/// </summary>
		/// <param name="e"><see cref="HookEventArgs"/> object that provides the arguments for event</param>
		internal bool OnHookInvoked(HookEventArgs e)
		{
            // Copied to a local so the null check and the call use the same delegate. With several
            // handlers, the last handler's result is returned, and a non-bool result counts as
            // false.
            HookEventHandler handler = HookInvoked;
            if (handler != null)
            {
                object res = handler.Invoke(this, e);
                if (res is bool)
                {
                    return (bool)res;
                }
            }

			return false;
		}

		#region Constructors

		/// <summary>
		/// Keyboard variant. procId is passed as the thread id to SetWindowsHookEx.
		/// </summary>
		internal LocalWindowsHook(Int32 procId)
		{
			m_hookType = NativeStructures.HookType.WH_KEYBOARD;
			m_filterFunc = this.FilterKeyboardInput;
			m_procId = procId;
			m_is_procId_installed = true;
		}

		internal LocalWindowsHook(IntPtr hWnd, bool toHideMouse)
		{
			m_hookType = NativeStructures.HookType.WH_MOUSE;
			m_filterFunc = this.FilterMouseInput;
			// GetWindowThreadProcessId returns the id of the thread that created hWnd. That thread
			// is hooked.
			int procId = NativeMethods.GetWindowThreadProcessId(hWnd, IntPtr.Zero);
			m_procId = procId;
			m_is_procId_installed = true;
			this.toHideMouseInput = toHideMouse;
			currenthWnd = hWnd;
		}

		internal LocalWindowsHook(IntPtr hWnd, bool toHideMouse, string objectName, object checkFunctionInScript)
		{
			m_hookType = NativeStructures.HookType.WH_MOUSE;
			m_filterFunc = this.FilterMouseInputInScript;
			int procId = NativeMethods.GetWindowThreadProcessId(hWnd, IntPtr.Zero);
			m_procId = procId;
			m_is_procId_installed = true;
			this.toHideMouseInput = toHideMouse;
			currenthWnd = hWnd;
			this.objectName = objectName;
			this.checkFunctionInScriptImplementation = checkFunctionInScript;
		}

		#endregion

		/// <summary>
		/// Returns null when no script object was given. Otherwise it invokes the script object's
		/// member "call" with this hook and inDom as arguments.
		/// </summary>
		private object CallScriptMethod(object inDom)
		{
			if (this.checkFunctionInScriptImplementation == null)
				return null;
			object[] param = { this, inDom };

			object result = checkFunctionInScriptImplementation.GetType().InvokeMember(
				"call",
				BindingFlags.InvokeMethod,
				null,
				checkFunctionInScriptImplementation,
				param,
				CultureInfo.InvariantCulture);

			return result;
		}

		#region Callbacks

		/// <summary>
		/// For WH_KEYBOARD, wParam carries the virtual-key code. Returning 1 keeps the keystroke
		/// from reaching the window; otherwise the next hook decides.
		/// </summary>
		internal IntPtr FilterKeyboardInput(int code, IntPtr wParam, IntPtr lParam)
		{
			IntPtr returnValue;
			foreach (DisabledKey key in DisabledKeys)
			{
				if (key.KeyCode == wParam.ToInt32() &&
					IsKeyPressed(key.Modifier))
				{
					returnValue = new IntPtr(1);
					return returnValue;
				}
			}

			return NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);
		}

		/// <summary>
		/// A key argument of 0 counts as already pressed, so a key registered with modifier 0 is
		/// always blocked.
		/// </summary>
		private static bool IsKeyPressed(Int32 key)
		{
			if (key == 0)
			{
				return true;
			}
			Int16 state = NativeMethods.GetKeyState(key);
			Byte[] byteState = BitConverter.GetBytes(state);

			// On little-endian machines byte 1 is the high-order byte of GetKeyState, which is
			// nonzero while the key is down.
			return (byteState[1] > 0);
		}


		internal IntPtr FilterFocusChanges(int code, IntPtr wParam, ref NativeStructures.CWPSTRUCT lParam)
		{
			// Messages for windows under ancestorRootWnd are passed on without marking a focus
			// change.
			if (NativeMethods.IsChild(ancestorRootWnd, lParam.hwnd))
				return NativeMethods.CallNextHookEx(this.focusHook, code, wParam, ref lParam);
			if (this.startFiltering)
			{


				// Only focus messages that arrive while OnHookInvoked runs in FilterMouseInput are
				// recorded.
				if (lParam.message == NativeStructures.WM_KILLFOCUS || lParam.message == NativeStructures.WM_SETFOCUS)
				{
					this.isFocusChanged = true;
				}
			}
			return NativeMethods.CallNextHookEx(this.focusHook, code, wParam, ref lParam);
		}

		/// <summary>
		/// When clicks are not hidden, the method only records the window under the mouse and
		/// chains. Otherwise a button-down inside the first-seen root window, but outside
		/// currenthWnd and currentElementHwnd, raises HookInvoked. The click is swallowed if a
		/// handler moved focus.
		/// </summary>
		internal IntPtr FilterMouseInput(int code, IntPtr wParam, IntPtr lParam)
		{
			bool ifMessageIsNotHandled = false;
			if (!toHideMouseInput)
				ifMessageIsNotHandled = true;
			IntPtr returnValue = ifMessageIsNotHandled ? NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam) : IntPtr.Zero;
		
			// lParam points to the mouse data supplied with the hook call. It is copied into a
			// managed structure.
			NativeStructures.MouseHookStruct mh = (NativeStructures.MouseHookStruct)Marshal.PtrToStructure(lParam,typeof(NativeStructures.MouseHookStruct));
			if (ifMessageIsNotHandled)
			{
				currentElementHwnd = mh.hwnd;
				return returnValue;
			}
			
			if (code >= 0)
			{
				IntPtr ancestor = NativeMethods.GetAncestor(mh.hwnd, 2); // GA_ROOT
				if (ancestorRootWnd == IntPtr.Zero)
				{
					ancestorRootWnd = ancestor;
				}
				IntPtr parentHandle = mh.hwnd;
				IntPtr p;
				// Walks GetParent to the outermost window and stores it in topParenthWnd.
				while ((p = NativeMethods.GetParent(parentHandle)) != IntPtr.Zero)
				{
					parentHandle = p;
				}
				topParenthWnd = parentHandle;
				if (wParam.ToInt32() == WM_LBUTTONDOWN || wParam.ToInt32() == WM_RBUTTONDOWN)
				{
					if (NativeMethods.IsChild(currenthWnd, mh.hwnd))
					{	return NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);	}
					if (NativeMethods.IsChild(currentElementHwnd, mh.hwnd))
					{	return NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);	}
					IntPtr dw = NativeMethods.GetDesktopWindow();
					if (NativeMethods.IsChild(dw, mh.hwnd))
					{	return NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);	}
					// Clicks in other top-level windows are not filtered.
					if (ancestor != ancestorRootWnd)
					{	return NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);	}

					HookEventArgs HookEvent = new HookEventArgs();
					HookEvent.HookCode = code;
					HookEvent.WParam = wParam;
					HookEvent.LParam = lParam;
					this.startFiltering = true;
					OnHookInvoked(HookEvent);
					this.startFiltering = false;

					// The next hook is still called, but returning 1 keeps the click from its
					// window.
					if (this.isFocusChanged)
					{
						this.isFocusChanged = false;
						NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);
						return new IntPtr(1);
					}
				}
			}
			return NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);
		}

		/// <summary>
		/// Uses the script callback instead of HookInvoked. Clicks on topParenthWnd, on
		/// currenthWnd, or under another root window pass through. A button-down elsewhere is
		/// swallowed when the script returns false.
		/// </summary>
		internal IntPtr FilterMouseInputInScript(int code, IntPtr wParam, IntPtr lParam)
		{
			if (!toHideMouseInput)
				return NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);

			NativeStructures.MouseHookStruct mh = (NativeStructures.MouseHookStruct)Marshal.PtrToStructure(lParam, typeof(NativeStructures.MouseHookStruct));

			if (code >= 0)
			{
				if (mh.hwnd == this.topParenthWnd)
				{	return NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);	}
				if (this.currenthWnd == mh.hwnd)
				{	return NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);	}
				IntPtr ancestor = NativeMethods.GetAncestor(mh.hwnd, 2); // GA_ROOT
				if (ancestor != this.topParenthWnd)
				{	return NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);	}

				if (wParam.ToInt32() == WM_LBUTTONDOWN || wParam.ToInt32() == WM_RBUTTONDOWN)
				{

					HookEventArgs HookEvent = new HookEventArgs();
					HookEvent.HookCode = code;
					HookEvent.WParam = wParam;
					HookEvent.LParam = lParam;

					// The script receives the object name. Its result is cast to bool, which
					// decides whether focus may leave.
					bool doLoseFocus = (bool)CallScriptMethod(this.objectName);
					if (!doLoseFocus)
					{
						NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);
						return new IntPtr(1);
					}
				}
			}

			return NativeMethods.CallNextHookEx(this.m_hhook, code, wParam, lParam);

		}

		#endregion


		#region Install and Uninstall
		/// <summary>
		/// Registers FilterFocusChanges as a WH_CALLWNDPROC hook on the same thread choice as
		/// Install. If registration fails, a zero handle breaks into an attached debugger.
		/// </summary>
		internal void InstallFocusHook()
		{
			focusFilterFunc = FilterFocusChanges;
			if (focusFilterFunc != null)
			{


				focusHook = NativeMethods.SetWindowsHookEx(
									NativeStructures.HookType.WH_CALLWNDPROC,
									focusFilterFunc,
									IntPtr.Zero,
									(m_is_procId_installed == true) ? m_procId : System.Threading.Thread.CurrentThread.ManagedThreadId);
				if (focusHook == IntPtr.Zero)
				{
					Debugger.Break();
				}
			}
		}

		/// <summary>
		/// Registers the callback chosen by the constructor on the recorded thread, or on the
		/// current managed thread id when none was recorded.
		/// </summary>
		internal void Install()
		{
			m_hhook = NativeMethods.SetWindowsHookEx(
							this.m_hookType,
							m_filterFunc,
							IntPtr.Zero,
							(m_is_procId_installed == true) ? m_procId : System.Threading.Thread.CurrentThread.ManagedThreadId);
		}


		/// <summary>
		/// Removes both hooks. It must run before Dispose, which clears the handles without
		/// unhooking.
		/// </summary>
		internal void Uninstall()
		{
			NativeMethods.UnhookWindowsHookEx(this.m_hhook);
			NativeMethods.UnhookWindowsHookEx(this.focusHook);
		}
		#endregion

		#region Resource cleanup

		private bool disposed = false;
		private bool startFiltering;
		private bool isFocusChanged;

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Clears the stored window and hook handles once. Repeat calls and the finalizer do
		/// nothing further.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!this.disposed)
			{
				this.currenthWnd = IntPtr.Zero;
				this.focusHook = IntPtr.Zero;
				this.topParenthWnd = IntPtr.Zero;
				this.m_hhook = IntPtr.Zero;
				
			}
			disposed = true;
		}

		~LocalWindowsHook()
		{
			this.Dispose(false);
		}

		/// <summary>
		/// Matches the native hook callback signature used by the keyboard and mouse filters.
		/// </summary>
		internal delegate IntPtr HookProc(int code, IntPtr wParam, IntPtr lParam);

		internal delegate IntPtr HookFocusProc(int code, IntPtr wParam, ref NativeStructures.CWPSTRUCT lParam);

        #endregion
    }
}
