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

		string getUserID();

		string GetDatabaseName();

		/// <summary>The server's ValidateUser response for this session (its Result holds the user's i18nsessioncontext).</summary>
		string GetValidateUserXmlResult();

		string getFileUrl(string fileId, UrlType type);

		void DownloadFile(Item fileItem, string fileName, bool overwrite);
	}
}
