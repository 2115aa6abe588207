#region Using Directives

using System;
using System.Globalization;
using System.Xml;
using Aras.Client.Service;
using Aras.IOM;

#endregion

namespace Aras.Client.Controls
{
	/// <summary>
	/// Asks the update service for news of a newer release and keeps the answer on the
	/// server: through the server connection when the page gave one, else through the client
	/// application's web service.
	/// </summary>
	internal class CheckUpdateHelper : IDisposable
	{
		private IArasUpdateConnector arasConnector;
		private InnovatorClientConnector clientConnector;
		private readonly IInnovatorServerConnector serverConnector = new InnovatorServerConnector();

		/// <summary>
		/// url is the client application's address; userAgent goes with the update service's
		/// requests.
		/// </summary>
		public void Initialize(Uri url, string userAgent)
		{
			arasConnector = new ArasUpdateConnector(userAgent);
			clientConnector = new InnovatorClientConnector(url);
		}

		public void SetInnovatorServerConnection(IServerConnection serverConnection)
		{
			serverConnector.Connection = serverConnection;
		}

		/// <summary>
		/// Asks the update service with the server's values and stores its answer; no answer
		/// (the service failed or is out of reach) stores nothing.
		/// </summary>
		public void RefreshUpdateInfo()
		{
			UpdateInfo updateInfo = arasConnector.CheckNewUpdates(InnovatorInfo, InnovatorUpdateInfoKey, InnovatorUpdateInfoIV, true);
			if (updateInfo == null) return;
			if (serverConnector.Connection != null)
			{
				serverConnector.StoreToVersionFile(updateInfo);
			}
			else
			{
				clientConnector.EndStoreToVersionFile(clientConnector.BeginStoreToVersionFile(updateInfo, InnovatorCoreVersion, null, null));
			}
		}

		public void BeginCheckNewUpdates(string info, string key, string iv, AsyncCallback callback, object state)
		{
			arasConnector.BeginCheckNewUpdates(info, key, iv, true, callback, state);
		}

		public UpdateInfo EndCheckNewUpdates(IAsyncResult ar)
		{
			return arasConnector.EndCheckNewUpdates(ar);
		}

		/// <summary>
		/// Loads the server's version file; the callback gets the state that EndIsNeedCheckUpdates
		/// takes.
		/// </summary>
		public void BeginIsNeedCheckUpdates(AsyncCallback callback, object state)
		{
			IsNeedCheckAsyncState st = new IsNeedCheckAsyncState(callback, state);
			st.InnovatorConnector = serverConnector;
			serverConnector.BeginLoadVersionFile(CompleteIsNeedCheck, st);
		}

		private void CompleteIsNeedCheck(IAsyncResult ar)
		{
			IsNeedCheckAsyncState st = ar.AsyncState as IsNeedCheckAsyncState;
			st.Result = ar;
			st.Callback(st);
		}

		/// <summary>
		/// A check is due when the version file holds no time of the last one, or when that time
		/// plus the file's interval in hours (24 when it names none) has passed.
		/// </summary>
		public bool EndIsNeedCheckUpdates(IAsyncResult ar)
		{
			IsNeedCheckAsyncState st = ar as IsNeedCheckAsyncState;
			XmlElement result = st.InnovatorConnector.EndLoadVersionFile(st.Result);
			XmlNode latest = result == null ? null : result.SelectSingleNode("Update/LatestUpdateTime");
			DateTime latestUpdateTime;
			if (latest == null || !DateTime.TryParse(latest.InnerText, CultureInfo.InvariantCulture, DateTimeStyles.None, out latestUpdateTime))
			{
				return true;
			}
			XmlNode interval = result.SelectSingleNode("Update/Interval");
			int hours = interval == null ? 24 : int.Parse(interval.InnerText, CultureInfo.InvariantCulture);
			return latestUpdateTime.AddHours(hours) < DateTime.UtcNow;
		}

		public string InnovatorUpdateInfoKey
		{
			get { return serverConnector.Key; }
			set { serverConnector.Key = value; }
		}

		public string InnovatorUpdateInfoIV
		{
			get { return serverConnector.IV; }
			set { serverConnector.IV = value; }
		}

		public string InnovatorInfo
		{
			get { return serverConnector.Info; }
			set { serverConnector.Info = value; }
		}

		public Version InnovatorCoreVersion
		{
			get { return serverConnector.InnovatorCoreVersion; }
			set { serverConnector.InnovatorCoreVersion = value; }
		}

		public void Dispose()
		{
			if (arasConnector != null) arasConnector.Dispose();
			if (clientConnector != null) clientConnector.Dispose();
		}
	}
}
