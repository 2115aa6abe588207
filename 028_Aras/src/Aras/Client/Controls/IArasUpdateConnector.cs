using System;
using System.Xml;
using Aras.Client.Service;
using Aras.IOM;

namespace Aras.Client.Controls
{
	/// <summary>
	/// The update service, asked whether a newer release exists.
	/// </summary>
	internal interface IArasUpdateConnector : IDisposable
	{
		void BeginCheckNewUpdates(String info, String key, String iv, bool use_encrypted_protocol, AsyncCallback callback, object state);
		UpdateInfo EndCheckNewUpdates(IAsyncResult ar);
		UpdateInfo CheckNewUpdates(String info, String key, String iv, bool use_encrypted_protocol);
	}

	/// <summary>
	/// The server, which keeps the update information in its version file, and the
	/// server's values the update service is asked with.
	/// </summary>
	internal interface IInnovatorServerConnector
	{
		IServerConnection Connection { get; set; }
		void StoreToVersionFile(UpdateInfo update_info);
		XmlElement LoadVersionFile();
		void BeginLoadVersionFile(AsyncCallback callback, object state);
		XmlElement EndLoadVersionFile(IAsyncResult ar);
		string Key { get; set; }
		string IV { get; set; }
		string Info { get; set; }
		Version InnovatorCoreVersion { get; set; }
	}
}
