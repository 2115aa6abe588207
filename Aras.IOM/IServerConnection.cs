using System.Collections;
using System.Xml;

namespace Aras.IOM
{
	/// <summary>
	/// The kinds of file URL a connection builds: a plain vault URL, or one that carries a download
	/// token.
	/// </summary>
	public enum UrlType
	{
		Default,
		SecurityToken
	}

	/// <summary>
	/// The road to the server. CallAction sends the request document under a SOAP action and fills
	/// the response document with the server's SOAP envelope (a Result or a Fault).
	/// </summary>
	public interface IServerConnection
	{
		void CallAction(string actionName, XmlDocument inDom, XmlDocument outDom);

		void DebugLog(string reason, object msg);

		bool DebugLogP();

		string getUserID();

		string GetDatabaseName();

		string[] GetDatabases();

		object GetOperatingParameter(string name, object defaultvalue);

		object GetSrvContext();

		object GetFromCache(string key);

		void InsertIntoCache(string key, object value, string path);

		string GetValidateUserXmlResult();

		string GetLicenseInfo(string issuer, string addonName);

		string getFileUrl(string fileId, UrlType type);

		ArrayList getFileUrls(ArrayList fileIds, UrlType type);

		void DownloadFile(Item fileItem, string fileName, bool overwrite);
	}
}
