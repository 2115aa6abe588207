/*
 * Declares the members that script reaches through IDispatch late binding to drive the update
 * check. They mirror CheckUpdateHelper's members, but the url and the core version travel as
 * strings, and the check result comes back as an XML document.
 */
#region Using Directives

using System;
using System.Runtime.InteropServices;
using Aras.IOM;

#endregion

namespace Aras.Client.Controls
{
	/// <summary>
	/// The update check helper as script sees it.
	/// </summary>
	[ComVisible(true)]
	[Guid("182F086B-5B1A-4B7D-AF4E-DD2960CDE00C")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface ICheckUpdateHelperComIncoming
	{
		void Initialize(string url, string userAgent);
		void RefreshUpdateInfo();
		/// <summary>
		/// The callback is a script object marshalled as IDispatch rather than an AsyncCallback
		/// delegate.
		/// </summary>
		void BeginCheckNewUpdates(string info, string key, string iv, [MarshalAs(UnmanagedType.IDispatch)] Object callback, Object state);
		ArasXmlDocument EndCheckNewUpdates([MarshalAs(UnmanagedType.IDispatch)] IAsyncResult ar);
		void SetInnovatorServerConnection([MarshalAs(UnmanagedType.IDispatch)] IServerConnection serverConnection);
		void BeginIsNeedCheckUpdates([MarshalAs(UnmanagedType.IDispatch)] Object callback, Object state);
		bool EndIsNeedCheckUpdates([MarshalAs(UnmanagedType.IDispatch)] IAsyncResult ar);
		string InnovatorUpdateInfoKey { get; set; }
		string InnovatorUpdateInfoIV { get; set; }
		string InnovatorInfo { get; set; }
		/// <summary>
		/// This property is a string here, while the helper's property is a Version.
		/// </summary>
		string InnovatorCoreVersion { get; set; }
	}
}
