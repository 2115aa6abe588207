using System;
using Microsoft.Win32;

namespace Aras.Innovator
{
	/// <summary>
	/// Wraps a browser window in the InnovatorWindow class of the installed browser's version.
	/// </summary>
	internal static class InnovatorWindowFactory
	{
		private const string InternetExplorer_RegistryPath = @"SOFTWARE\Microsoft\Internet Explorer";

		internal static InnovatorWindow Create(SHDocVW.IWebBrowser2 nativeInternetExplorer)
		{
			int version = InternetExplorerMajorVersion();
			if (version <= 6)
				return new InnovatorIE6Window(nativeInternetExplorer);
			if (version == 7)
				return new InnovatorIE7Window(nativeInternetExplorer);
			return new InnovatorIE8Window(nativeInternetExplorer);
		}

		// svcVersion holds the real version from IE 10 on, where Version stays at 9.x.
		private static int InternetExplorerMajorVersion()
		{
			using (var key = Registry.LocalMachine.OpenSubKey(InternetExplorer_RegistryPath))
			{
				var version = (string)(key.GetValue("svcVersion") ?? key.GetValue("Version"));
				return new Version(version).Major;
			}
		}
	}
}
