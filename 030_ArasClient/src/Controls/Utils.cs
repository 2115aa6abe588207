/*
 * Implements the script-facing utility control: a COM-visible UserControl whose methods take
 * browser window objects from script, get the native handle through the document's IOleWindow, and
 * then act on it with Win32 calls. Keyboard hooks are kept per window handle in an instance table,
 * and mouse hooks in two static tables, one keyed by handle and one by a name-and-handle pair.
 * Installing, adjusting and removing a hook must therefore use the same key. Most public members
 * pass exceptions to UnhandledErrorHandler and then rethrow them, so script still sees the
 * failure. Closing a root window hands the work to a background thread.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing.Design;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Permissions;
using System.Threading;
using System.Windows.Forms;

using Aras.Diagnostics;
using Aras.IOM;

namespace Aras.Client.Controls
{
    /// <summary>
    /// No class interface is generated, so COM callers bind through IUtilsComIncoming and the
    /// members it declares.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None), ComVisible(true)]
    public class Utils : UserControl, IUtilsComIncoming
    {
        /// <summary>
        /// Runs once before the type is first used, so the thread exception handler and visual
        /// styles are in place before any instance exists.
        /// </summary>
        static Utils()
        {
            UnhandledErrorHandler.AttachThreadExceptionHandler();

            Application.EnableVisualStyles();
        }

        #region Interface implementation

        /// <summary>
        /// Returns the Visible flag of the browser found through the window's service provider. A
        /// null window, an InvalidCastException from the query, or a null service all count as
        /// visible. The helper passes that exception to HandleException before rethrowing, so a
        /// failure caught here has still been reported.
        /// </summary>
        public bool IsWindowVisible(object window)
        {
            mshtml.IHTMLWindow2 win = (mshtml.IHTMLWindow2)window;
            if (win != null)
            {
                //check the top window handle
                //Since the code of this method can be also be run on other Cloud application domains in IE where this expression
                //will throw an Exception we wrap the code below.
                object topWindow = null;
                try
                {
                    // The first GUID names the service and the second the interface requested; the
                    // result is then cast to IWebBrowser2.
                    topWindow = QueryServiceFromServiceProvider(window, "0002DF05-0000-0000-C000-000000000046",
                            "D30C1661-CDAF-11d0-8A3E-00C04FC9E26E");
                }
                catch (InvalidCastException)
                {
                    topWindow = null;
                }

                if (topWindow != null)
                {
                    SHDocVW.IWebBrowser2 wb = (SHDocVW.IWebBrowser2)topWindow;
                    return wb.Visible;
                }
            }
            return true;
        }

        /// <summary>
        /// Matches "YES" or "1" exactly and case-sensitively; the caller upper-cases values first,
        /// so "yes" passes while "true" or "on" do not.
        /// </summary>
        private static bool IsTrue(string value)
        {
            return value.Equals("YES") || value.Equals("1");
        }

        /// <summary>
        /// Unpacks one object argument: an array of the url, a comma-separated feature string and
        /// the IWebBrowser2 to drive. A shorter array or a wrong element type throws on index or
        /// cast. Features are applied before Navigate is called.
        /// </summary>
        private static void ApplySettingsAndNavigate(object o)
        {
            object[] args = (object[])o;
            string url = (string)args[0];
            string winReqDescr = (string)args[1];
            SHDocVW.IWebBrowser2 ie = (SHDocVW.IWebBrowser2)args[2];

            //Apply winReqDescr to popup window

            if (winReqDescr != null)
            {
                // Example: "width=400, toolbar=no,resizable" yields WIDTH=400, TOOLBAR=NO and
                // RESIZABLE with no value, which defaults to YES. The result is width 400, toolbar
                // off and a resizable window.
                string[] tokens = winReqDescr.Split(',');
                foreach (string t in tokens)
                {
                    string token = t.Trim().ToUpperInvariant();
                    // Only the text between the first and second '=' becomes the value; anything
                    // after a further '=' is dropped.
                    string[] parts = token.Split('=');
                    token = parts[0];
                    string value = parts.Length > 1 ? parts[1] : "YES";

                    // Unknown feature names fall through without effect. Numeric features use
                    // int.Parse with the invariant culture, so a value like "400px" throws
                    // FormatException out of this method.
                    switch (token)
                    {
                        case "FULLSCREEN":
                            ie.FullScreen = IsTrue(value);
                            break;

                        case "HEIGHT":
                            ie.Height = int.Parse(value, CultureInfo.InvariantCulture);
                            break;

                        case "LEFT":
                            ie.Left = int.Parse(value, CultureInfo.InvariantCulture);
                            break;

                        case "MENUBAR":
                            ie.MenuBar = IsTrue(value);
                            break;

                        case "RESIZABLE":
                            ie.Resizable = IsTrue(value);
                            break;

                        case "STATUS":
                            ie.StatusBar = IsTrue(value);
                            break;

                        case "TOOLBAR":
                            // ToolBar takes an int, so the flag is mapped to 1 or 0.
                            ie.ToolBar = IsTrue(value) ? 1 : 0;
                            break;

                        case "TOP":
                            ie.Top = int.Parse(value, CultureInfo.InvariantCulture);
                            break;

                        case "WIDTH":
                            ie.Width = int.Parse(value, CultureInfo.InvariantCulture);
                            break;
                    }
                }
            }

            //Open popup window
            object flags = null;
            object targetFrameName = null;
            object postData = null;
            object headers = null;
            ie.Navigate(url, ref flags, ref targetFrameName, ref postData, ref headers);
        }

        /// <summary>
        /// Runs a fixed OLE command on the document through IOleCommandTarget.Exec. The template
        /// URI is passed only when it is a string; any other value, including an omitted argument,
        /// becomes null. Callers need unmanaged-code permission.
        /// </summary>
        [
        SecurityPermission(SecurityAction.Demand, UnmanagedCode = true),
        ]
        public void PrintPreviewDocument(object document, [Optional]object printTemplateUri)
        {
            try
            {
                const uint nCmdID = 7;

                //This is a OLECMDEXECOPT_DODEFAULT flag.
                const uint nCmdExecOpt = 0;

                // An explicit IUnknown pointer lets the document be requested as the privately
                // declared IOleCommandTarget. GetIUnknownForObject adds a reference, and the
                // finally block releases it on success and failure alike.
                IntPtr iUnknown = Marshal.GetIUnknownForObject(document);
                try
                {
                    object varTemplateUri = printTemplateUri as string;
                    object varOut = null;
                    IOleCommandTarget oleCmdTarget = (IOleCommandTarget)Marshal.GetTypedObjectForIUnknown(iUnknown, typeof(IOleCommandTarget));

                    // ThrowExceptionForHR turns a failing code from Exec into an exception and
                    // lets success codes pass.
                    int err = oleCmdTarget.Exec(IntPtr.Zero, nCmdID, nCmdExecOpt, ref varTemplateUri, ref varOut);

                    Marshal.ThrowExceptionForHR(err);
                }
                finally
                {
                    Marshal.Release(iUnknown);
                }
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        /// <summary>
        /// InnovatorUser.Current is read on every access; nothing is cached here.
        /// </summary>
        public IInnovatorUserComIncoming CurrentInnovatorUser
        {
            get
            {
                try
                { return InnovatorUser.Current; }
                catch (Exception e) { UnhandledErrorHandler.HandleException(e); throw; }
            }
        }

        /// <summary>
        /// The explicit implementations return the public factories' results as interface types, so
        /// .NET callers get the concrete SplashScreen or Balloon while COM callers get the
        /// interface.
        /// </summary>
        ISplashScreenComIncoming IUtilsComIncoming.CreateSplashScreen()
        {
            try
            { return CreateSplashScreen(); }
            catch (Exception e) { UnhandledErrorHandler.HandleException(e); throw; }
        }

        public SplashScreen CreateSplashScreen()
        {
            try
            { return new SplashScreen(); }
            catch (Exception e) { UnhandledErrorHandler.HandleException(e); throw; }
        }

        IBalloonComIncoming IUtilsComIncoming.CreateBalloon()
        {
            try
            { return CreateBalloon(); }
            catch (Exception e) { UnhandledErrorHandler.HandleException(e); throw; }
        }

        /// <summary>
        /// Each read builds a new SystemInfo, so repeated reads return distinct objects.
        /// </summary>
        public ISystemInfoComIncoming SystemInfo
        {
            get
            {
                try
                { return new SystemInfo(); }
                catch (Exception e) { UnhandledErrorHandler.HandleException(e); throw; }
            }
        }

        public Balloon CreateBalloon()
        {
            try
            { return new Balloon(); }
            catch (Exception e) { UnhandledErrorHandler.HandleException(e); throw; }
        }

        /// <summary>
        /// True only when the running code holds unrestricted SecurityPermission.
        /// </summary>
        public bool CheckThatFullTrustIsSetForSite()
        {
            try
            { return SecurityManager.IsGranted(new SecurityPermission(PermissionState.Unrestricted)); }
            catch (Exception e) { UnhandledErrorHandler.HandleException(e); throw; }
        }

        /// <summary>
        /// A null array makes the ArrayList constructor throw ArgumentNullException, which is
        /// reported and rethrown.
        /// </summary>
        public ArrayList GetArrayListForStringArray(string[] array)
        {
            try
            { return new ArrayList(array); }
            catch (Exception e) { UnhandledErrorHandler.HandleException(e); throw; }
        }

        /// <summary>
        /// Adds one key-and-modifier combination to, or removes it from, the disabled list of a
        /// keyboard hook on the thread that owns the window's document. The hook is created and
        /// installed on the first call for a handle and kept in _mWhs. After each change, hooks
        /// whose handles no longer resolve to a thread are uninstalled and dropped.
        /// </summary>
        public void HideKeyboardInput(int keyCode, bool doHide, int modifierCode, object window)
        {
            try
            {
                if (window == null)
                {
                    throw new ArgumentException("The window object cannot be null");
                }

                mshtml.HTMLWindow2 sourceWindow = (mshtml.HTMLWindow2)window;
                IOleWindow oleWindow = null;
                // Polls the document until it can be viewed as IOleWindow; the loop ends only once
                // that cast succeeds.
                while (oleWindow == null)
                {
                    oleWindow = sourceWindow.document as IOleWindow;
                }

                IntPtr currenthWnd = oleWindow.GetWindow();

                //Get the thread that owns the window
                int currentThreadId = NativeMethods.GetWindowThreadProcessId(currenthWnd, IntPtr.Zero);

                DisabledKey dkey = new DisabledKey(keyCode, modifierCode);
                LocalWindowsHook lwh;

                // The table is keyed by document window handle while each hook is bound to a
                // thread id, so two handles on one thread each get their own hook.
                if (_mWhs.ContainsKey(currenthWnd))
                {
                    lwh = (LocalWindowsHook)_mWhs[currenthWnd];
                }
                else
                {
                    lwh = new LocalWindowsHook(currentThreadId);
                    lwh.Install();
                    _mWhs.Add(currenthWnd, lwh);
                }

                if (doHide)
                {
                    if (!lwh.DisabledKeys.Contains(dkey))
                    {
                        lwh.DisabledKeys.Add(dkey);
                    }
                }
                else
                {
                    if (lwh.DisabledKeys.Contains(dkey))
                    {
                        lwh.DisabledKeys.Remove(dkey);
                    }
                }

                // Stale handles are collected first and removed in a second loop, because changing
                // the Hashtable while enumerating its Keys would invalidate the enumerator.
                ArrayList als = new ArrayList();

                //Iterate all windows to unhook if required ones are not exiting any more
                int dummyThreadId;
                foreach (IntPtr hw in _mWhs.Keys)
                {
                    dummyThreadId = NativeMethods.GetWindowThreadProcessId(hw, IntPtr.Zero);
                    // GetWindowThreadProcessId returns 0 for a handle that no longer names a
                    // window, which marks its hook as stale.
                    if (dummyThreadId == 0)
                    {
                        als.Add(hw);
                    }
                }

                LocalWindowsHook dummylwh;

                foreach (IntPtr curWnd in als)
                {
                    dummylwh = (LocalWindowsHook)_mWhs[curWnd];
                    dummylwh.Uninstall();
                    _mWhs.Remove(curWnd);
                }
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        /// <summary>
        /// Edits the GWL_STYLE bits of the root window above the given OLE window; GetAncestor with
        /// GA_ROOT walks up to that root first. Callers need unmanaged-code permission.
        /// </summary>
        [
        SecurityPermission(SecurityAction.Demand, UnmanagedCode = true),
        ]
        public void SetBrowserWindowStyle(object pIOleWindow, int style, bool addStyle)
        {
            try
            {
                if (pIOleWindow == null)
                {
                    throw new ArgumentNullException("pIOleWindow");
                }

                IOleWindow oleWin = pIOleWindow as IOleWindow;
                if (oleWin == null)
                {
                    throw new ArgumentException("Invalid parameter, doesn't implement IOleWindow interface: ", pIOleWindow.ToString());
                }

                IntPtr wnd = oleWin.GetWindow();

                const int GA_ROOT = 2;
                wnd = NativeMethods.GetAncestor(wnd, GA_ROOT);

                int windowLong = NativeMethods.GetWindowLong(wnd, NativeConstants.GWL_STYLE);

                if (addStyle)
                {
                    windowLong = windowLong | style;
                }
                else
                {
                    // Bits are removed only when every bit of style is already set. With current
                    // 14 and style 6, 14 & 6 is 6 and the result is 8; with current 10, 10 & 6 is
                    // 2 and the style stays as it was.
                    if ((windowLong & style) == style)
                    {
                        //Take one's style off
                        windowLong = windowLong ^ style;
                    }
                }

                // SetWindowLong returns the previous style, so 0 means failure only when that
                // earlier style was not already 0; in that case the last Win32 error is read.
                int exRes = NativeMethods.SetWindowLong(wnd, NativeConstants.GWL_STYLE, windowLong);

                if (exRes == 0)
                {
                    int errCode = Marshal.GetLastWin32Error();
                }
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        public IShellDataObject CreateShellDataObject()
        {
            try
            {
                return new ShellDataObject();
            }
            catch (Exception e) { UnhandledErrorHandler.HandleException(e); throw; }
        }

        /// <summary>
        /// Finds the root window above the given window's document and stores it in mainHWnd. The
        /// closing itself is left to ClosePopupWindowsInNewThread on a separate thread, so this
        /// call does not wait for any window to close.
        /// </summary>
        public void CloseRootWindow(object childWindow)
        {
            try
            {
                if (childWindow == null)
                {
                    throw new ArgumentException("The window object cannot be null");
                }

                // The document is read by reflection, so any COM window object exposing a document
                // property works, not only a typed HTMLWindow2.
                object document = childWindow.GetType().InvokeMember("document",
                    BindingFlags.GetProperty,
                    null,
                    childWindow,
                    null,
                    CultureInfo.InvariantCulture);

                IOleWindow oleWindow = (IOleWindow)document;

                IntPtr hw = oleWindow.GetWindow();

                const uint GA_ROOT = 2;
                mainHWnd = NativeMethods.GetAncestor(hw, GA_ROOT);

                //In some cases we are not able to close windows immediately (js errors)
                //work-around - using another low priority thread to close those windows
                callInNewThread(new ThreadStart(ClosePopupWindowsInNewThread));
            }
            catch (Exception e) { UnhandledErrorHandler.HandleException(e); throw; }
        }

        #endregion

        #region Private fields

        /// <summary>
        /// Keyboard hooks for HideKeyboardInput, keyed by window handle; this table is per
        /// instance, unlike the static mouse hook tables.
        /// </summary>
        private readonly Hashtable _mWhs = new Hashtable();

        /// <summary>
        /// The closing thread and the root handle it works on are shared between CloseRootWindow
        /// and that thread; mainHWnd must be set before the thread starts.
        /// </summary>
        private Thread th2CloseWnd;
        private IntPtr mainHWnd;

        #endregion

        #region Private methods

        private void callInNewThread(ThreadStart thStartDelegate)
        {
            if (th2CloseWnd == null)
            {
                th2CloseWnd = new Thread(thStartDelegate);
            }
            th2CloseWnd.Priority = ThreadPriority.Lowest;
            th2CloseWnd.Start();
        }

        /// <summary>
        /// Walks the windows at mainHWnd's level from the first one and closes every window whose
        /// owner is mainHWnd, then closes mainHWnd itself. Owned popups therefore close before the
        /// window that owns them.
        /// </summary>
        private void ClosePopupWindowsInNewThread()
        {
            const int GW_HWNDFIRST = 0;
            const int GW_OWNER = 4;
            const int GW_HWNDNEXT = 6;
            IntPtr childHWnd = NativeMethods.GetWindow(mainHWnd, GW_HWNDFIRST);
            while (childHWnd != IntPtr.Zero)
            {
                // The next handle is fetched before the current window is closed, because a closed
                // window can no longer be used to step to its successor.
                IntPtr nextHWnd = NativeMethods.GetWindow(childHWnd, GW_HWNDNEXT);
                if (childHWnd != mainHWnd && NativeMethods.GetWindow(childHWnd, GW_OWNER) == mainHWnd)
                {
                    CloseWindow(childHWnd);
                }
                childHWnd = nextHWnd;
            }

            //Finally, close the root
            CloseWindow(mainHWnd);
        }

        /// <summary>
        /// Sends WM_SYSCOMMAND with SC_CLOSE, the same request as the window menu's Close item, so
        /// the window runs its normal close handling. SendMessage waits until the window has
        /// processed it.
        /// </summary>
        internal static void CloseWindow(IntPtr hWnd)
        {
            const int WM_SYSCOMMAND = 274;
            const int SC_CLOSE = 61536;
            NativeMethods.SendMessage(hWnd, WM_SYSCOMMAND, new IntPtr(SC_CLOSE), IntPtr.Zero);
        }

        /// <summary>
        /// Changes the hide flag of a hook already registered for the handle; a handle without a
        /// hook is ignored. It takes the SWhsMouse lock like the start and stop methods, so the
        /// three can run on different threads.
        /// </summary>
        [ComVisible(false)]
        public static void ToHideMouseInput(bool doHide, IntPtr hWnd)
        {
            lock (SWhsMouse)
            {
                LocalWindowsHook lwh;
                if (SWhsMouse.TryGetValue(hWnd, out lwh))
                {
                    lwh.toHideMouseInput = doHide;
                }
            }
        }

        [ComVisible(false)]
        public static void StartHookingMouseInput(bool doHide, IntPtr hWnd, HookEventHandler checkMethod)
        {
            // THIS METHOD CAN BE CALLED MULTIPLE TIMES FOR THE SAME HOOKER OBJECT
            // E.G. directly with doHide=true and after that via Show event with doHide=false
            lock (SWhsMouse)
            {
                LocalWindowsHook lwh;
                // doHide applies only when the hook is first created; for an existing hook, use
                // ToHideMouseInput to change the flag.
                if (!SWhsMouse.TryGetValue(hWnd, out lwh))
                {
                    lwh = new LocalWindowsHook(hWnd, doHide);
                    lwh.Install();
                    lwh.InstallFocusHook();
                    SWhsMouse.Add(hWnd, lwh);
                }
                // The handler is added on every call, even for an existing hook, so passing the
                // same handler twice subscribes it twice.
                lwh.HookInvoked += checkMethod;

                //Get the topest parent
                IntPtr parentWindow = lwh.currenthWnd;
                // Walks GetParent until it returns zero. topParenthWnd ends as the last non-zero
                // parent and is left unchanged when the window has no parent.
                while ((parentWindow = NativeMethods.GetParent(parentWindow)) != IntPtr.Zero)
                {
                    lwh.topParenthWnd = parentWindow;
                }
            }
        }

        /// <summary>
        /// Uninstalls and forgets the hook for the handle; a handle that was never hooked is
        /// ignored.
        /// </summary>
        [ComVisible(false)]
        public static void StopHookingMouseInput(IntPtr hWnd)
        {
            lock (SWhsMouse)
            {
                LocalWindowsHook lwh;
                if (SWhsMouse.TryGetValue(hWnd, out lwh))
                {
                    lwh.Uninstall();
                    SWhsMouse.Remove(hWnd);
                }
            }
        }

        /// <summary>
        /// Looks up the script hook by name and document window handle; if no hook is registered
        /// for that pair, the call does nothing.
        /// </summary>
        public void ToHideMouseInputInScript(bool doHide, object window, string name)
        {
            try
            {
                if (window == null)
                {
                    throw new ArgumentException("The window object cannot be null");
                }

                object document = window.GetType().InvokeMember("document",
                    BindingFlags.GetProperty,
                    null,
                    window,
                    null,
                    CultureInfo.InvariantCulture);

                IOleWindow oleWindow = (IOleWindow)document;

                IntPtr iE = oleWindow.GetWindow();
                KeyStruct ks;
                ks.name = name;
                ks.hWnd = iE;

                if (SWhsMouseInScript.ContainsKey(ks))
                {
                    LocalWindowsHook lwh = (LocalWindowsHook)SWhsMouseInScript[ks];
                    lwh.toHideMouseInput = doHide;
                }
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        public void StartHookingMouseInputInScript(bool doHide, object window, string name, object checkFunctionInScript)
        {
            try
            {
                if (window == null)
                {
                    throw new ArgumentException("The window object cannot be null");
                }

                LocalWindowsHook lwh;

                object document = window.GetType().InvokeMember("document",
                    BindingFlags.GetProperty,
                    null,
                    window,
                    null,
                    CultureInfo.InvariantCulture);

                IOleWindow oleWindow = (IOleWindow)document;

                IntPtr iE = oleWindow.GetWindow();
                KeyStruct ks;
                ks.name = name;
                ks.hWnd = iE;

                // An existing hook keeps its original doHide and script callback; only a new pair
                // uses these arguments.
                if (SWhsMouseInScript.ContainsKey(ks))
                {
                    lwh = (LocalWindowsHook)SWhsMouseInScript[ks];
                }
                else
                {
                    // A new hook is installed before it is stored, and the finally block disposes
                    // it if Install or Add throws.
                    LocalWindowsHook newHook = null;
                    try
                    {
                        newHook = new LocalWindowsHook(iE, doHide, name, checkFunctionInScript);
                        newHook.Install();
                        SWhsMouseInScript.Add(ks, newHook);
                        lwh = newHook;
                        // Clearing newHook marks success, so the finally block leaves the stored
                        // hook alone.
                        newHook = null;
                    }
                    finally
                    {
                        if (newHook != null)
                        {
                            newHook.Dispose();
                        }
                    }
                }

                //Get the topest parent
                IntPtr parentWindow = lwh.currenthWnd;
                IntPtr nextParent;
                // This loop stops on the topmost ancestor, or on the window itself when it has no
                // parent, so topParenthWnd is always assigned.
                while ((nextParent = NativeMethods.GetParent(parentWindow)) != IntPtr.Zero)
                {
                    parentWindow = nextParent;
                }
                lwh.topParenthWnd = parentWindow;
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        public void StopHookingMouseInputInScript(object window, string name)
        {
            try
            {
                if (window == null)
                {
                    throw new ArgumentException("The window object cannot be null");
                }

                object document = window.GetType().InvokeMember("document",
                    BindingFlags.GetProperty,
                    null,
                    window,
                    null,
                    CultureInfo.InvariantCulture);

                IOleWindow oleWindow = (IOleWindow)document;

                IntPtr iE = oleWindow.GetWindow();
                KeyStruct ks;
                ks.name = name;
                ks.hWnd = iE;

                // The Hashtable indexer returns null for a missing key, so stopping a pair that
                // was never started does nothing.
                LocalWindowsHook lwh = (LocalWindowsHook)SWhsMouseInScript[ks];

                if (lwh != null)
                {
                    lwh.Uninstall();
                    SWhsMouseInScript.Remove(ks);
                }
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        public bool IsValueNumber(string value, string locale)
        {
            try
            {
                return InternalUtils.IsValueNumber(value, locale);
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        /// <summary>
        /// Hashtable compares these keys with the default value-type Equals, so a key matches only
        /// when both name and handle are equal.
        /// </summary>
        private struct KeyStruct
        {
            public string name;
            public IntPtr hWnd;
        }

        #region Helper Methods

        /// <summary>
        /// An object without the imported IServiceProvider interface fails the cast with
        /// InvalidCastException, and malformed GUID strings make the Guid constructor throw
        /// FormatException.
        /// </summary>
        public object QueryServiceFromServiceProvider(object serviceProvider, string guidService, string riid)
        {
            try
            {
                IServiceProvider tmp = (IServiceProvider)serviceProvider;
                Guid g = new Guid(guidService);
                Guid r = new Guid(riid);
                object ret;
                tmp.QueryService(ref g, ref r, out ret);
                return ret;
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        #endregion

        #region Currently used methods exposed to script

        public IXmlHttpRequestManagerComIncoming CreateXmlHttpRequestManager()
        {
            try
            {
                return new XmlHttpRequestManager();
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        /// <summary>
        /// A null or empty type falls back to the "Text" format, and the result is whatever
        /// Clipboard.GetData returns for it.
        /// </summary>
        public object getClipboardData(string dataType)
        {
            try
            {
                if (string.IsNullOrEmpty(dataType))
                {
                    dataType = "Text";
                }
                return Clipboard.GetData(dataType);
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        /// <summary>
        /// A null data value clears the whole clipboard instead of storing an empty entry of the
        /// given format.
        /// </summary>
        public void setClipboardData(string dataType, object data)
        {
            try
            {
                if (string.IsNullOrEmpty(dataType))
                {
                    dataType = "Text";
                }

                if (data != null)
                {
                    Clipboard.SetData(dataType, data);
                }
                else
                {
                    Clipboard.Clear();
                }
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        /// <summary>
        /// Failures here are not reported and rethrown; the exception's ToString text is returned
        /// as the result instead.
        /// </summary>
        public string TakeScreenshot(string param, object window)
        {
            try
            {
                Controls.Printing.ScreenshotManager shotManager = new Controls.Printing.ScreenshotManager();
                Controls.Printing.ScreenshotObject screenshotOptions = shotManager.ParseParams(param);

                return shotManager.TakeScreenshot(screenshotOptions, window);
            }
            catch (Exception ex)
            {
                return ex.ToString();
            }
        }

        /// <summary>
        /// Both position getters read the screen position of the top-left corner of the client area
        /// of the window hosting the document.
        /// </summary>
        public int GetWindowYPosition(object window)
        {
            NativeStructures.RECT rect = GetClientRect(window);
            return rect.top;
        }

        public int GetWindowXPosition(object window)
        {
            NativeStructures.RECT rect = GetClientRect(window);
            return rect.left;
        }

        /// <summary>
        /// GetClientRect yields left and top of 0 in client coordinates, and ClientToScreen shifts
        /// them to screen coordinates. If the client origin lies at screen point 108,81,
        /// GetWindowXPosition returns 108 and GetWindowYPosition returns 81.
        /// </summary>
        private NativeStructures.RECT GetClientRect(object window)
        {
            if (window == null)
            {
                throw new ArgumentException("The window object cannot be null");
            }

            mshtml.HTMLWindow2 sourceWindow = (mshtml.HTMLWindow2)window;
            IOleWindow oleWindow = null;

            while (oleWindow == null)
            {
                oleWindow = sourceWindow.document as IOleWindow;
            }

            IntPtr iE = oleWindow.GetWindow();

            NativeStructures.RECT rectBounds = new NativeStructures.RECT();

            NativeMethods.GetClientRect(iE, ref rectBounds);

            NativeMethods.ClientToScreen(iE, ref rectBounds);
            return rectBounds;
        }

        #endregion

        /// <summary>
        /// These static mouse hook tables are shared by every Utils instance. SWhsMouse is keyed by
        /// handle and locked by the static methods; SWhsMouseInScript is keyed by the
        /// name-and-handle pair used by the script methods.
        /// </summary>
        private static readonly Dictionary<IntPtr, LocalWindowsHook> SWhsMouse = new Dictionary<IntPtr, LocalWindowsHook>();
        private static readonly Hashtable SWhsMouseInScript = new Hashtable();

        #endregion

        /// <summary>
        /// Methods are declared in vtable order, QueryStatus before Exec, because COM calls bind by
        /// slot position rather than by name.
        /// </summary>
        [Guid("B722BCCB-4E68-101B-A2BC-00AA00404770"), ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        private interface IOleCommandTarget
        {
            void QueryStatus(
                [In, Out] ref Guid pguidCmdGroup,
                [In] uint cCmds,
                [In, Out, MarshalAs(UnmanagedType.LPArray, SizeParamIndex = 1)] NativeStructures.OLECMD[] prgCmds,
                [In, Out] ref NativeStructures.OLECMDTEXT CmdText);

            int Exec(
                [In] IntPtr pguidCmdGroup,
                [In] uint nCmdId,
                [In] uint nCmdExecOpt,
                [In] ref object pvaIn,
                [In, Out] ref object pvaOut);
        }
    }
}
