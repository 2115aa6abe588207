/*
 * Prepares an Internet Explorer hosted client. When the SetupDotNetAppDomain type is initialized,
 * it reads a salt query parameter from the AppDomain configuration file URL and adds a
 * machine-level code group for a cbin URL built from that salt. SpecialIE7Settings must run
 * BackupCurrent before ApplyRequired, RestoreOriginal or ApplyToCurrentProcess, because each of
 * those compares the required SyncMode5 against the backed-up registry value. InnovatorWindow
 * wraps a browser and adds it to a static list. It receives DWebBrowserEvents2 through a
 * connection point, and on NewWindow2 it creates and wraps a new in-process browser. The version
 * subclasses only change which event sink type they connect.
 */
using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Net;
using System.Net.Cache;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Policy;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Windows.Forms;
using System.Collections.Generic;
using Microsoft.Win32;

namespace Aras.Innovator
{
    /// <summary>
    /// Exposed to COM with no class interface. Creating an instance first runs the static
    /// constructor, so the policy change happens at most once per AppDomain.
    /// </summary>
    [ComVisible(true)]
    [Guid("41E69E90-A397-4E0C-B8A2-08696410ADCE")]
    [ClassInterface(ClassInterfaceType.None)]
    [SuppressMessage("Microsoft.Design", "CA1053:StaticHolderTypesShouldNotHaveConstructors")]
    public class SetupDotNetAppDomain
    {
        /// <summary>
        /// The body is empty. What matters is that constructing an instance forces the static
        /// constructor to run first.
        /// </summary>
        public SetupDotNetAppDomain()
        {
            // The constructor should be absent
            // We don't need it actually 
            // We use static constructor(<c>static SetupDotNetAppDomain(){}</c>) instead.
        }

        [SuppressMessage("Microsoft.Performance", "CA1810:InitializeReferenceTypeStaticFieldsInline")]
        static SetupDotNetAppDomain()
        {
            // If DoSetup throws, for example because the salt is missing, the runtime reports a
            // TypeInitializationException. The type then cannot be used for the rest of the
            // AppDomain.
            DoSetup();
        }

        private static void DoSetup()
        {
            // The configuration file location is parsed as a URI so that its query string can be
            // read. For example, ".../cbin/app.config?salt=7" gives the salt "7".
            Uri requestUri = new Uri(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile);
            string salt = HttpUtility.ParseQueryString(requestUri.Query)["salt"];
            // Without a salt the method stops here, and no code group is added.
            if (salt == null) throw new NotImplementedException("There must be a salt parameter");
            string url = new Uri(requestUri, "../X-salt=" + salt + "-X/cbin/").ToString() + "*";
            // Walks the policy levels. Only the first level of type Machine is changed, and the
            // method returns as soon as it has been changed.
            System.Collections.IEnumerator policyHierarchy = SecurityManager.PolicyHierarchy();
            while (policyHierarchy.MoveNext())
            {
                PolicyLevel pl = (PolicyLevel)policyHierarchy.Current;
                if (pl.Type == PolicyLevelType.Machine)
                {
                    // The new UnionCodeGroup sits under the machine root group. Assemblies whose
                    // URL matches the pattern get that level's named FullTrust permission set.
                    pl.RootCodeGroup.AddChild(new UnionCodeGroup(new UrlMembershipCondition(url), new PolicyStatement(pl.GetNamedPermissionSet("FullTrust"))));
                    return;
                }
            }
        }
    }

    /// <summary>
    /// Temporarily changes the current user's IE settings and makes this process follow them.
    /// </summary>
    internal class SpecialIE7Settings
    {
        #region Fields
		
		/// <summary>
		/// Both registry paths are opened under HKEY_CURRENT_USER, so only the current user's
		/// settings are read or changed.
		/// </summary>
		private const string AllowWindowReuse_RegistryPath = @"SOFTWARE\Microsoft\Internet Explorer\Main";
		private const string AllowWindowReuse_Name = "AllowWindowReuse";
		private const string SyncMode5_RegistryPath = @"Software\Microsoft\Windows\CurrentVersion\Internet Settings";

		private const AllowWindowReuse AllowWindowReuseRequired = AllowWindowReuse.Deny;

        /// <summary>
        /// Defaults to EveryVisit. RequiredSyncMode5 can replace it, and a value of LeaveAsIs is
        /// swapped for the backed-up registry value in BackupCurrent.
        /// </summary>
        private SyncMode5 _syncMode5Required = SyncMode5.EveryVisit;
		/// <summary>
		/// Filled by BackupCurrent. IsAbsent means the registry value did not exist.
		/// </summary>
		private SyncMode5 SyncMode5Bak;
		private AllowWindowReuse AllowWindowReuseBak;

		/// <summary>
		/// When true, ApplyToCurrentProcess uses NoCacheNoStore instead of the level mapped from
		/// the sync mode.
		/// </summary>
		private bool _disableHttpWebRequestCache;

        #endregion
		

		/// <summary>
		/// Has to be set before BackupCurrent, because that is where LeaveAsIs gets resolved.
		/// </summary>
		internal SyncMode5 RequiredSyncMode5
		{
			set { _syncMode5Required = value; }
		}

		internal bool DisableHttpWebRequestCache
		{
			set { _disableHttpWebRequestCache = value;}
		}

		#region Helpers

		/// <summary>
		/// Mirrors the DWORD stored in the registry. IsAbsent is the default passed to GetValue, so
		/// a missing value reads as -1.
		/// </summary>
		private enum AllowWindowReuse
		{
			Allow = 1,
			Deny = 0,
			IsAbsent = -1
		}

		/// <summary>
		/// Holds state for one EnumChildWindows pass: it counts the child windows whose class name
		/// equals tabClassName.
		/// </summary>
		private class TabWindowClassHelper
		{
			/// <summary>
			/// Fixed buffer size. A class name that does not fit makes GetWindowClass return an
			/// empty string, so that window never counts as a tab.
			/// </summary>
			private const int MAX_PATH = 512;

			private int tabsCount = 0;
			internal string tabClassName;
			private StringBuilder buffer = new StringBuilder(MAX_PATH, MAX_PATH);

			/// <summary>
			/// Returning true continues the enumeration and false stops it. The walk stops on the
			/// second matching window, because more matches cannot change HasMultipleTabs.
			/// </summary>
			internal bool OnWindow(IntPtr hwnd, IntPtr lParam)
			{
				string windowClass = GetWindowClass(hwnd, buffer);
				if (tabClassName != windowClass)
					return true;

				tabsCount++;

				// we have 2 tabs at least, so we should run new process to avoid 
				// issue when explorer.exe restart cause closing explorer.exe and all related cache.
				if (1 < tabsCount)
					return false;

				return true;
			}

			internal bool HasMultipleTabs
			{
				get { return 1 < tabsCount; }
			}
		}

        #endregion
				
		#region API routines

		/// <summary>
		/// Reads the class name into the shared buffer. A nonzero return is the number of
		/// characters copied.
		/// </summary>
		private static string GetWindowClass(IntPtr hwnd, StringBuilder buffer)
		{
			uint ret = UnsafeNativeMethods.RealGetWindowClass(hwnd, buffer, (uint)buffer.Capacity);
			if (0 == ret)
			{
				int errorCode = Marshal.GetLastWin32Error();
				const int lastError_InsufficientBuffer = 87;
				switch (errorCode)
				{
					// https://connect.microsoft.com/VisualStudio/feedback/details/527127
					// RealGetWindowClass does not handle buffer overflow. Instead, it returns 0 with last error set to ERROR_INSUFFICIENT_BUFFER. 
					case lastError_InsufficientBuffer:
						// An empty name matches no tab class name, so the window is simply
						// skipped.
						return "";
					default:
						// Any other error aborts the whole enumeration by throwing out of the
						// callback.
						throw new NotImplementedException("Something wrong happend during RealGetWindowClass call (" + errorCode + ")");
				}
			}
			else
			{
				return buffer.ToString(0, (int)ret);
			}
		}

		/// <summary>
		/// Maps IE's page-refresh setting to a .NET cache level. Never gives CacheIfAvailable,
		/// OnIEStart and EveryVisit give Revalidate, and Automatically or any other value gives
		/// Default.
		/// </summary>
		private static HttpRequestCacheLevel SyncMode5ToCacheLevel(SyncMode5 syncMode5)
		{
			switch (syncMode5)
			{
				case SyncMode5.Never:
					return HttpRequestCacheLevel.CacheIfAvailable;
				case SyncMode5.OnIEStart:
					return HttpRequestCacheLevel.Revalidate;
				case SyncMode5.EveryVisit:
					return HttpRequestCacheLevel.Revalidate;
				case SyncMode5.Automatically:
					return HttpRequestCacheLevel.Default;
				default: // though we don't expect this
					return HttpRequestCacheLevel.Default;
			}
		}

		#endregion

		#region Apply methods

		/// <summary>
		/// Must be called first. Both values are read as stored DWORDs and cast to the enums, with
		/// a missing value read as IsAbsent.
		/// </summary>
		internal virtual void BackupCurrent()
		{
			using (var pp = Registry.CurrentUser.OpenSubKey(SyncMode5_RegistryPath))
				SyncMode5Bak = (SyncMode5)pp.GetValue("SyncMode5", SyncMode5.IsAbsent);
			// With LeaveAsIs, the required value becomes the current one. The inequality checks
			// below then find no difference, so nothing is written or restored.
			if (SyncMode5.LeaveAsIs == _syncMode5Required)
				_syncMode5Required = SyncMode5Bak;

			using (var pp = Registry.CurrentUser.OpenSubKey(AllowWindowReuse_RegistryPath))
				AllowWindowReuseBak = (AllowWindowReuse)pp.GetValue(AllowWindowReuse_Name, AllowWindowReuse.IsAbsent);
		}

        [SuppressMessage("Microsoft.Reliability", "CA2000:DisposeObjectsBeforeLosingScope")]
		internal virtual void ApplyRequired()
		{
			// Writes only when the required value differs from the backup. RestoreOriginal uses
			// the same test, so it undoes only a write that really happened.
			if (_syncMode5Required != SyncMode5Bak)
			{
				using (var pp = Registry.CurrentUser.OpenSubKey(SyncMode5_RegistryPath, true))
					pp.SetValue("SyncMode5", _syncMode5Required, RegistryValueKind.DWord);
			}

			// Writes Deny (0) whenever the stored value is anything else, including when it is
			// absent (-1). RestoreOriginal only touches SyncMode5, so this value stays as written.
			if (0 != AllowWindowReuseBak)
			{
				using (var pp = Registry.CurrentUser.OpenSubKey(AllowWindowReuse_RegistryPath, true))
					pp.SetValue(AllowWindowReuse_Name, AllowWindowReuse.Deny, RegistryValueKind.DWord);
			}
		}

		/// <summary>
		/// If SyncMode5 was absent before, it is deleted rather than written back, which leaves the
		/// key as it was found.
		/// </summary>
		internal virtual void RestoreOriginal()
		{
			if (_syncMode5Required != SyncMode5Bak)
			{
				using (var pp = Registry.CurrentUser.OpenSubKey(SyncMode5_RegistryPath, true))
					if (SyncMode5.IsAbsent == SyncMode5Bak)
						pp.DeleteValue("SyncMode5");
					else
						pp.SetValue("SyncMode5", SyncMode5Bak, RegistryValueKind.DWord);
			}
		}

		/// <summary>
		/// INTERNET_OPTION_SETTINGS_CHANGED makes WinINet in this process re-read the registry
		/// settings just written. The cache policy then applies to every HttpWebRequest created
		/// afterwards.
		/// </summary>
		internal virtual void ApplyToCurrentProcess()
		{
			if (_syncMode5Required != SyncMode5Bak)
				UnsafeNativeMethods.InternetSetOption(
						IntPtr.Zero,
						InternetOptionsToSetOrQuery.INTERNET_OPTION_SETTINGS_CHANGED,
						null,
						0);

			// A required value of IsAbsent (LeaveAsIs with no registry value) leaves the default
			// cache policy untouched. For example, EveryVisit without DisableHttpWebRequestCache
			// gives Revalidate.
			if (SyncMode5.IsAbsent != _syncMode5Required)
			{
				// To prevent IE from reloading request to Innovator webservice
				var policy = new HttpRequestCachePolicy(
						_disableHttpWebRequestCache
							? HttpRequestCacheLevel.NoCacheNoStore
							: SyncMode5ToCacheLevel(_syncMode5Required)); // SyncMode5 has adequate HttpRequestCacheLevel
				HttpWebRequest.DefaultCachePolicy = policy;
			}
		}

		/// <summary>
		/// Searches for child windows of class "TabWindowClass". SpecialIE9Settings searches for
		/// "Frame Tab" instead.
		/// </summary>
		internal virtual bool RestartIsRequired(int HWND)
		{
			return RestartIsRequired("TabWindowClass", HWND);
		}

		/// <summary>
		/// Uses a new helper on each call so counts never carry over between calls. Returns true
		/// only when at least two descendants of HWND have the given class.
		/// </summary>
		internal static bool RestartIsRequired(string TabName, int HWND)
		{
			TabWindowClassHelper helper = new TabWindowClassHelper();
			helper.tabClassName = TabName;
			UnsafeNativeMethods.EnumChildWindows((IntPtr)HWND, helper.OnWindow, IntPtr.Zero);
			return helper.HasMultipleTabs;
		}

		#endregion
    }

	/// <summary>
	/// Differs from SpecialIE7Settings only in the tab window class name it searches for.
	/// </summary>
	internal class SpecialIE9Settings : SpecialIE7Settings
	{
		internal override bool RestartIsRequired(int HWND)
		{
			return RestartIsRequired("Frame Tab", HWND);
		}
	}

	internal static class IEFactory
	{
		/// <summary>
		/// Keeps a new IE instance only if its top window belongs to this process. Otherwise the
		/// instance is closed and null is returned, which callers must handle.
		/// </summary>
		internal static SHDocVW.IWebBrowser2 CreateInternetExplorer()
		{
			var inst = new SHDocVW.InternetExplorerClass();

			int windowProccessId = UnsafeNativeMethods.GetWindowProcessId((IntPtr)inst.HWND);
			if (windowProccessId == Process.GetCurrentProcess().Id)
				return inst;

			// https://connect.microsoft.com/VisualStudio/feedback/details/475101
			// https://support.microsoft.com/kb/2628046
			// create couple of processes and last wont be associated with HWND for some reason
			inst.Quit();
			return null;
		}
	}

    // Starts internal logic when new IE window is opened.
    // Adds removes Innovator window to/from global list of opened windows. 
    public class InnovatorWindow
    {
        /// <summary>
        /// List of all browser windows shown by this client.
        /// </summary>
		private static List<InnovatorWindow> allOpenedWindows = new List<InnovatorWindow>();

		/// <summary>
		/// Stays empty until some window in allOpenedWindows is an InnovatorMainWindow. Each new
		/// InnovatorWindow retries the lookup until it succeeds.
		/// </summary>
		private static string baseUrl = string.Empty;
		/// <summary>
		/// Each wrapped browser gets this property set to "1" through PutProperty.
		/// </summary>
		private const string specialFlagName = "good";

		internal SHDocVW.IWebBrowser2 pIWebBrowser2;

		/// <summary>
		/// Set by StartListeningIEEvents and cleared by StopListeningIEEvents. Stopping requires an
		/// earlier start, because Disconnect is called on this value.
		/// </summary>
		protected System.Windows.Forms.AxHost.ConnectionPointCookie SinkCookie { get; set; }

		/// <summary>
		/// InitializeBaseUrl runs before this window is added to the list, so it only sees windows
		/// created earlier.
		/// </summary>
		internal InnovatorWindow(SHDocVW.IWebBrowser2 nativeInternetExplorer)
		{
			InitializeBaseUrl();

			pIWebBrowser2 = nativeInternetExplorer;
			pIWebBrowser2.PutProperty(specialFlagName, "1");
			allOpenedWindows.Add(this);
		}

		/// <summary>
		/// Supplies IE's new-window request with an in-process browser that is already wrapped and
		/// listening. If creation fails, it returns without setting ppDisp or cancel.
		/// </summary>
		internal virtual void NewWindow2(ref object ppDisp, ref bool cancel)
		{
			var newBrowser = IEFactory.CreateInternetExplorer();
			if (newBrowser == null)
				return;

			// The new window will not accept items dragged onto it.
			newBrowser.RegisterAsDropTarget = false;
			var innovatorWindow = InnovatorWindowFactory.Create(newBrowser);
			innovatorWindow.StartListeningIEEvents();
			ppDisp = newBrowser;
		}

		/// <summary>
		/// Reached through the sink's OnQuit. It disconnects the event sink before dropping the
		/// window from the static list.
		/// </summary>
		protected virtual void OnQuit()
        {
            // turn off events
            StopListeningIEEvents();

			allOpenedWindows.Remove(this);
        }

		internal virtual void StartListeningIEEvents()
        {
			// Connects a new sink for DWebBrowserEvents2. Subclasses override this only to pass
			// their own sink type.
			SinkCookie = new System.Windows.Forms.AxHost.ConnectionPointCookie(pIWebBrowser2, new WebBrowserEvent(this), typeof(SHDocVW.DWebBrowserEvents2));
        }

        internal void StopListeningIEEvents()
        {
            SinkCookie.Disconnect();
            SinkCookie = null;
        }

		private static void InitializeBaseUrl()
		{
			if (!string.IsNullOrEmpty(baseUrl))
				return;

			foreach (var window in allOpenedWindows)
			{
				var mainWindow = window as InnovatorMainWindow;
				if (mainWindow != null)
				{
					baseUrl = Regex.Replace(mainWindow.pIWebBrowser2.LocationURL, @"scripts(.*)", "");
					break;
				}
			}
		}

		#region Nested types

		/// <summary>
		/// Implements every DWebBrowserEvents2 method. Only NewWindow2 and OnQuit forward to the
		/// owning window, and the empty virtual handlers are there for subclasses to override.
		/// Deriving from StandardOleMarshalObject gives standard COM marshaling instead of the
		/// free-threaded marshaler.
		/// </summary>
		[ClassInterface(ClassInterfaceType.None)]
		internal class WebBrowserEvent : StandardOleMarshalObject, SHDocVW.DWebBrowserEvents2
		{
			protected InnovatorWindow innovatorWindow;

			public WebBrowserEvent(InnovatorWindow innovatorWindow)
			{
				this.innovatorWindow = innovatorWindow;
			}

			public virtual void BeforeNavigate2(object pDisp, ref object urlObject, ref object flags, ref object targetFrameName, ref object postData, ref object headers, ref bool cancel)
			{
			}

			public virtual void ClientToHostWindow(ref long cX, ref long cY)
			{
			}

			public virtual void CommandStateChange(long command, bool enable)
			{
			}

			public virtual void DocumentComplete(object pDisp, ref object urlObject)
			{
			}

			public virtual void DownloadBegin()
			{
			}

			public virtual void DownloadComplete()
			{
			}

			public virtual void FileDownload(ref bool cancel)
			{
			}

			public virtual void NavigateComplete2(object pDisp, ref object urlObject)
			{
			}

			public virtual void NavigateError(object pDisp, ref object url, ref object frame, ref object statusCode, ref bool cancel)
			{
			}

			public virtual void NewWindow2(ref object ppDisp, ref bool cancel)
			{
				innovatorWindow.NewWindow2(ref ppDisp, ref cancel);
			}

			public virtual void OnFullScreen(bool fullScreen)
			{
			}

			public virtual void OnMenuBar(bool menuBar)
			{
			}

			public virtual void OnQuit()
			{
				innovatorWindow.OnQuit();
			}

			public virtual void OnStatusBar(bool statusBar)
			{
			}

			public virtual void OnTheaterMode(bool theaterMode)
			{
			}

			public virtual void OnToolBar(bool toolBar)
			{
			}

			public virtual void OnVisible(bool visible)
			{
			}

			public virtual void PrintTemplateInstantiation(object pDisp)
			{
			}

			public virtual void PrintTemplateTeardown(object pDisp)
			{
			}

			public virtual void PrivacyImpactedStateChange(bool bImpacted)
			{
			}

			public virtual void ProgressChange(int progress, int progressMax)
			{
			}

			public virtual void PropertyChange(string szProperty)
			{
			}

			public virtual void SetSecureLockIcon(int secureLockIcon)
			{
			}

			public virtual void StatusTextChange(string text)
			{
			}

			public virtual void TitleChange(string text)
			{
			}

			public virtual void UpdatePageStatus(object pDisp, ref object nPage, ref object fDone)
			{
			}

			public virtual void WindowClosing(bool isChildWindow, ref bool cancel)
			{
			}

			public virtual void WindowSetHeight(int height)
			{
			}

			public virtual void WindowSetLeft(int left)
			{
			}

			public virtual void WindowSetResizable(bool resizable)
			{
			}

			public virtual void WindowSetTop(int top)
			{
			}

			public virtual void WindowSetWidth(int width)
			{
			}
		}
		private delegate void IERegisterHandler(SHDocVW.IWebBrowser2 ie);

		#endregion
	}

	/// <summary>
	/// The constructor chain IE8 → IE7 → IE6 → base runs InitializeBaseUrl and registration once.
	/// Each level's sink inherits the handlers of the level below.
	/// </summary>
	internal class InnovatorIE6Window : InnovatorWindow
	{
		internal InnovatorIE6Window(SHDocVW.IWebBrowser2 nativeInternetExplorer)
			: base(nativeInternetExplorer)
		{
		}

		internal override void StartListeningIEEvents()
		{
			// Connects the IE6 sink, whose DocumentComplete and DownloadBegin overrides have empty
			// bodies.
			SinkCookie = new System.Windows.Forms.AxHost.ConnectionPointCookie(pIWebBrowser2, new IE6WebBrowserEvent(this), typeof(SHDocVW.DWebBrowserEvents2));
		}

		[ClassInterface(ClassInterfaceType.None)]
		internal class IE6WebBrowserEvent : WebBrowserEvent
		{
			public IE6WebBrowserEvent(InnovatorWindow innovatorWindow)
				: base(innovatorWindow)
			{
			}

			#region WebBrowserEvent's event handlers

			public override void DocumentComplete(object pDisp, ref object urlObject)
			{
			}

			public override void DownloadBegin()
			{
			}

			#endregion
		}
	}

	internal class InnovatorIE7Window : InnovatorIE6Window
	{
		internal InnovatorIE7Window(SHDocVW.IWebBrowser2 nativeInternetExplorer)
			: base(nativeInternetExplorer)
		{
		}

		internal override void StartListeningIEEvents()
		{
			SinkCookie = new System.Windows.Forms.AxHost.ConnectionPointCookie(pIWebBrowser2, new IE7WebBrowserEvent(this), typeof(SHDocVW.DWebBrowserEvents2));
		}

		[ClassInterface(ClassInterfaceType.None)]
		internal class IE7WebBrowserEvent : IE6WebBrowserEvent
		{
			public IE7WebBrowserEvent(InnovatorWindow innovatorWindow)
				: base(innovatorWindow)
			{
			}
		}
	}

	internal class InnovatorIE8Window : InnovatorIE7Window
	{
		internal InnovatorIE8Window(SHDocVW.IWebBrowser2 nativeInternetExplorer)
			: base(nativeInternetExplorer)
		{
		}

		internal override void StartListeningIEEvents()
		{
			SinkCookie = new System.Windows.Forms.AxHost.ConnectionPointCookie(pIWebBrowser2, new IE8WebBrowserEvent(this), typeof(SHDocVW.DWebBrowserEvents2));
		}

		[ClassInterface(ClassInterfaceType.None)]
		internal class IE8WebBrowserEvent : IE7WebBrowserEvent
		{
			public IE8WebBrowserEvent(InnovatorWindow innovatorWindow)
				: base(innovatorWindow)
			{
			}
		}
	}
}
