/*
 * Wraps an InnovatorClientService created for one base URI and exposes its asynchronous
 * store-to-version-file call as a Begin/End pair; the End call takes the IAsyncResult returned by
 * Begin, and Dispose releases the service.
 */
using System;
using Aras.Client.Service;

namespace Aras.Client.Controls
{
	internal class InnovatorClientConnector : IDisposable
	{
		private InnovatorClientService service;

		public InnovatorClientConnector(Uri baseUri)
		{
			service = new InnovatorClientService(baseUri);
			// Requests authenticate as the current Windows user.
			service.Credentials = System.Net.CredentialCache.DefaultCredentials;
		}

		internal IAsyncResult BeginStoreToVersionFile(UpdateInfo updateInfo, Version server_version, AsyncCallback callback, object state)
		{
			// The version is sent as its string form.
			return service.BeginStoreToVersionFile(updateInfo, server_version.ToString(), callback, state);
		}
		internal void EndStoreToVersionFile(IAsyncResult ar)
		{
			service.EndStoreToVersionFile(ar);
		}

		#region IDisposable
		protected virtual void Dispose(bool disposing)
		{
			if (disposing && service != null)
			{
				service.Dispose();
				service = null;
			}
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		#endregion
	}
}
