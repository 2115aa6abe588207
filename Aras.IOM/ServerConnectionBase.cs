using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net;
using System.Runtime.Caching;
using System.Xml;
using Aras.IOME.Licensing;

namespace Aras.IOM
{
	/// <summary>
	/// The base of a connection: the server's in-process connection (Aras.Server.Core.IOMConnection)
	/// and HttpServerConnection derive from it. What it builds on CallAction is here: file URLs
	/// and vault downloads.
	/// </summary>
	public abstract class ServerConnectionBase : IServerConnection
	{
		public abstract void CallAction(string actionName, XmlDocument inDom, XmlDocument outDom);

		public abstract string getUserID();

		public abstract string GetDatabaseName();

		public abstract string GetValidateUserXmlResult();

		protected abstract string UserName { get; }

		/// <summary>The MD5 hash of the user's password, as the server and vault take it.</summary>
		protected abstract string UserPassword { get; }

		public virtual void DebugLog(string reason, object msg)
		{
			Trace.WriteLine(Convert.ToString(msg, CultureInfo.InvariantCulture), reason);
		}

		public virtual bool DebugLogP()
		{
			return false;
		}

		public virtual string[] GetDatabases()
		{
			return new string[0];
		}

		public virtual object GetOperatingParameter(string name, object defaultvalue)
		{
			return defaultvalue;
		}

		public virtual object GetSrvContext()
		{
			return null;
		}

		public virtual object GetFromCache(string key)
		{
			return MemoryCache.Default.Get(key);
		}

		/// <summary>Caches value under key until the file at path changes.</summary>
		public virtual void InsertIntoCache(string key, object value, string path)
		{
			var policy = new CacheItemPolicy();
			if (!string.IsNullOrEmpty(path))
				policy.ChangeMonitors.Add(new HostFileChangeMonitor(new[] { Path.GetFullPath(path) }));
			MemoryCache.Default.Set(key, value, policy);
		}

		/// <summary>Null: this connection has no licence information to give.</summary>
		public virtual string GetLicenseInfo(string issuer, string addonName)
		{
			return null;
		}

		protected virtual ILicenseManagerWebService GetLicenseManagerWebService()
		{
			throw new NotSupportedException("This connection gives no license manager service.");
		}

		internal ILicenseManagerWebService GetLicenseManagerWebServiceInternal()
		{
			return GetLicenseManagerWebService();
		}

		/// <summary>Sends a request that carries attached files; this connection sends the request alone.</summary>
		internal virtual void CallActionWithFiles(string actionName, XmlDocument inDom, XmlDocument outDom, IDictionary<string, string> files)
		{
			CallAction(actionName, inDom, outDom);
		}

		#region Files

		/// <summary>
		/// The vault URL of a file: {vault}?dbName=..&amp;fileId=..&amp;fileName=..&amp;vaultId=..,
		/// on the user's default vault when the file is there, else on the first vault holding it.
		/// </summary>
		public virtual string getFileUrl(string fileId, UrlType type)
		{
			if (fileId == null)
				throw new ArgumentNullException("fileId");
			return BuildFileUrl(GetFileWithLocations(fileId));
		}

		public virtual ArrayList getFileUrls(ArrayList fileIds, UrlType type)
		{
			if (fileIds == null)
				throw new ArgumentNullException("fileIds");
			var urls = new ArrayList(fileIds.Count);
			foreach (object fileId in fileIds)
				urls.Add(getFileUrl(Convert.ToString(fileId, CultureInfo.InvariantCulture), type));
			return urls;
		}

		/// <summary>
		/// Downloads a File item from its vault to fileName. The item's Located relationships (with
		/// their Vault items) are used when it has them, else they are read from the server.
		/// </summary>
		public virtual void DownloadFile(Item fileItem, string fileName, bool overwrite)
		{
			if (fileItem == null)
				throw new ArgumentNullException("fileItem");
			if (!overwrite && File.Exists(fileName))
				throw new IOException("The file '" + fileName + "' already exists.");
			Item file = fileItem.getRelationships("Located").getItemCount() > 0 ? fileItem : GetFileWithLocations(fileItem.getID());
			var request = (HttpWebRequest)WebRequest.Create(BuildFileUrl(file));
			SetAuthenticationHeaders(request.Headers);
			using (var response = request.GetResponse())
			using (var input = response.GetResponseStream())
			using (var output = File.Create(fileName))
			{
				input.CopyTo(output);
			}
		}

		/// <summary>The headers that identify the user to the server and the vault.</summary>
		internal void SetAuthenticationHeaders(WebHeaderCollection headers)
		{
			headers.Add("AUTHUSER", Uri.EscapeDataString(UserName ?? ""));
			headers.Add("AUTHPASSWORD", UserPassword ?? "");
			headers.Add("DATABASE", Uri.EscapeDataString(GetDatabaseName() ?? ""));
		}

		private Item GetFileWithLocations(string fileId)
		{
			Item file = new Innovator(this).applyAML(
				"<AML><Item type='File' action='get' id=" + Quote(fileId) + " select='id,filename'>" +
				"<Relationships><Item type='Located' action='get' select='related_id'>" +
				"<related_id><Item type='Vault' action='get' select='id,vault_url'/></related_id>" +
				"</Item></Relationships></Item></AML>");
			if (file.isError())
				throw new InvalidOperationException("File '" + fileId + "' could not be read: " + file.getErrorString());
			return file;
		}

		private string BuildFileUrl(Item file)
		{
			Item located = file.getRelationships("Located");
			if (located.getItemCount() == 0)
				throw new InvalidOperationException("File '" + file.getID() + "' is in no vault.");
			Item vault = ChooseVault(located);
			string vaultUrl = TransformVaultUrl(vault.getProperty("vault_url", ""));
			return string.Format(CultureInfo.InvariantCulture, "{0}?dbName={1}&fileId={2}&fileName={3}&vaultId={4}",
				vaultUrl, Uri.EscapeDataString(GetDatabaseName() ?? ""), file.getID(),
				Uri.EscapeDataString(file.getProperty("filename", "")), vault.getID());
		}

		/// <summary>The Vault of the user's default vault when the file is located there, else of the first location.</summary>
		private Item ChooseVault(Item located)
		{
			Item user = new Innovator(this).applyAML(
				"<AML><Item type='User' action='get' id=" + Quote(getUserID() ?? "") + " select='default_vault'/></AML>");
			string defaultVault = user.isError() ? "" : user.getProperty("default_vault", "");
			for (int i = 0; i < located.getItemCount(); i++)
			{
				Item vault = located.getItemByIndex(i).getRelatedItem();
				if (vault != null && string.Equals(vault.getID(), defaultVault, StringComparison.OrdinalIgnoreCase))
					return vault;
			}
			return located.getItemByIndex(0).getRelatedItem();
		}

		/// <summary>Vault URLs with $[...] variables are resolved by the server (TransformVaultServerURL).</summary>
		internal string TransformVaultUrl(string vaultUrl)
		{
			if (vaultUrl.IndexOf('$') < 0)
				return vaultUrl;
			XmlDocument inDom = Item.CreateXmlDocument();
			inDom.AppendChild(inDom.CreateElement("url")).InnerText = vaultUrl;
			XmlDocument outDom = Item.CreateXmlDocument();
			CallAction("TransformVaultServerURL", inDom, outDom);
			XmlNode result = outDom.SelectSingleNode(Item.XPathBody + "/*/Result");
			return result == null ? vaultUrl : result.InnerText;
		}

		private static string Quote(string value)
		{
			return "'" + System.Security.SecurityElement.Escape(value) + "'";
		}

		#endregion
	}
}
