using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Security;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;

namespace Aras.IOM
{
	/// <summary>
	/// A connection to the server over HTTP. Each action is a POST of a SOAP envelope
	/// (Envelope/Body/{action}/{request}) to InnovatorServer.aspx with the headers SOAPACTION,
	/// DATABASE, AUTHUSER and AUTHPASSWORD (the MD5 of the password). The server answers with an
	/// envelope holding a Result or a SOAP Fault; a request that fails on the way gives a Fault too.
	/// A cookie container keeps the server's session between calls.
	/// </summary>
	public class HttpServerConnection : ServerConnectionBase
	{
		private const string SoapEnvelopeUri = "http://schemas.xmlsoap.org/soap/envelope/";

		private readonly string innovatorServerUrl;
		private readonly string database;
		private readonly string userName;
		private readonly string userPassword;
		private readonly CookieContainer cookies = new CookieContainer();
		private string validateUserXmlResult = "";
		private string userId;

		internal HttpServerConnection(string innovatorServerUrl, string database, string userName, string password)
		{
			if (innovatorServerUrl == null)
				throw new ArgumentNullException("innovatorServerUrl");
			this.innovatorServerUrl = innovatorServerUrl;
			this.database = database;
			this.userName = userName;
			// A password that is already an MD5 hash (such as the one a server session holds) is
			// sent as it is.
			this.userPassword = password == null ? null
				: Regex.IsMatch(password, "^[0-9a-fA-F]{32}$") ? password : Innovator.ScalcMD5(password);
		}

		protected override string UserName
		{
			get { return userName; }
		}

		protected override string UserPassword
		{
			get { return userPassword; }
		}

		public override string GetDatabaseName()
		{
			return database;
		}

		public override string getUserID()
		{
			return userId;
		}

		public override string GetValidateUserXmlResult()
		{
			return validateUserXmlResult;
		}

		/// <summary>Validates the user (ValidateUser) and keeps the user's id and session data.</summary>
		public Item Login()
		{
			XmlDocument inDom = Item.CreateXmlDocument();
			inDom.LoadXml("<Item/>");
			XmlDocument outDom = Item.CreateXmlDocument();
			CallAction("ValidateUser", inDom, outDom);
			Item result = Item.FromResponse(this, outDom);
			if (!result.isError())
			{
				validateUserXmlResult = outDom.OuterXml;
				XmlNode id = outDom.SelectSingleNode(Item.XPathResult + "/id");
				userId = id == null ? null : id.InnerText;
			}
			return result;
		}

		/// <summary>Ends the server session (LogOff), which also unlocks what the user locked.</summary>
		public void Logout()
		{
			XmlDocument inDom = Item.CreateXmlDocument();
			inDom.LoadXml("<logoff/>");
			CallAction("LogOff", inDom, Item.CreateXmlDocument());
			validateUserXmlResult = "";
			userId = null;
		}

		/// <summary>The ids of the server's databases, from DbList.aspx beside InnovatorServer.aspx.</summary>
		public override string[] GetDatabases()
		{
			var request = (HttpWebRequest)WebRequest.Create(new Uri(new Uri(innovatorServerUrl), "DbList.aspx"));
			XmlDocument list = Item.CreateXmlDocument();
			using (WebResponse response = request.GetResponse())
			using (Stream stream = response.GetResponseStream())
			{
				list.Load(stream);
			}
			var result = new List<string>();
			foreach (XmlNode id in list.SelectNodes("DBList/DB/@id"))
				result.Add(id.Value);
			return result.ToArray();
		}

		public override void CallAction(string actionName, XmlDocument inDom, XmlDocument outDom)
		{
			var request = CreateRequest(innovatorServerUrl, actionName);
			byte[] body = Encoding.UTF8.GetBytes(BuildEnvelope(actionName, inDom));
			request.ContentType = "text/xml; charset=utf-8";
			Send(request, body, outDom);
		}

		/// <summary>
		/// A request with attached files goes as multipart/form-data to the user's default vault,
		/// which keeps the files and passes the envelope (part XMLdata) on to the server. Each
		/// file part is named by the id of its File item.
		/// </summary>
		internal override void CallActionWithFiles(string actionName, XmlDocument inDom, XmlDocument outDom, IDictionary<string, string> files)
		{
			Item user = new Innovator(this).applyAML("<AML><Item type='User' action='get' id='" + SecurityElement.Escape(userId ?? "") + "' select='default_vault'><default_vault><Item type='Vault' action='get' select='vault_url'/></default_vault></Item></AML>");
			Item vault = user.isError() ? null : user.getPropertyItem("default_vault");
			if (vault == null)
			{
				Item.CreateFault(outDom, "The user has no default vault for the files: " + user.getErrorString());
				return;
			}
			var request = CreateRequest(TransformVaultUrl(vault.getProperty("vault_url", "")), actionName);
			string boundary = Guid.NewGuid().ToString("N", CultureInfo.InvariantCulture);
			request.ContentType = "multipart/form-data; boundary=" + boundary;
			using (var body = new MemoryStream())
			{
				WritePart(body, boundary, "Content-Disposition: form-data; name=\"XMLdata\"\r\nContent-Type: text/xml; charset=utf-8", Encoding.UTF8.GetBytes(BuildEnvelope(actionName, inDom)));
				foreach (KeyValuePair<string, string> file in files)
				{
					WritePart(body, boundary, "Content-Disposition: form-data; name=\"" + file.Key + "\"; filename=\"" + Path.GetFileName(file.Value) + "\"\r\nContent-Type: application/octet-stream", File.ReadAllBytes(file.Value));
				}
				byte[] end = Encoding.ASCII.GetBytes("--" + boundary + "--\r\n");
				body.Write(end, 0, end.Length);
				Send(request, body.ToArray(), outDom);
			}
		}

		private static void WritePart(Stream body, string boundary, string headers, byte[] content)
		{
			byte[] head = Encoding.UTF8.GetBytes("--" + boundary + "\r\n" + headers + "\r\n\r\n");
			body.Write(head, 0, head.Length);
			body.Write(content, 0, content.Length);
			body.Write(new byte[] { 13, 10 }, 0, 2);
		}

		private HttpWebRequest CreateRequest(string url, string actionName)
		{
			var request = (HttpWebRequest)WebRequest.Create(url);
			request.Method = "POST";
			request.CookieContainer = cookies;
			request.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
			request.Headers.Add("SOAPACTION", actionName);
			SetAuthenticationHeaders(request.Headers);
			return request;
		}

		/// <summary>
		/// Envelope/Body/{action} around the request's root element; a request that is already an
		/// envelope goes as it is.
		/// </summary>
		private static string BuildEnvelope(string actionName, XmlDocument inDom)
		{
			XmlElement root = inDom == null ? null : inDom.DocumentElement;
			if (root != null && root.LocalName == "Envelope")
				return root.OuterXml;
			return "<SOAP-ENV:Envelope xmlns:SOAP-ENV=\"" + SoapEnvelopeUri + "\"><SOAP-ENV:Body><" + actionName + ">" +
				(root == null ? "" : root.OuterXml) +
				"</" + actionName + "></SOAP-ENV:Body></SOAP-ENV:Envelope>";
		}

		/// <summary>
		/// Posts the body and loads the answer into outDom. An answer with an error status still
		/// carries the server's fault; an answer that is no XML, or no answer, becomes a fault.
		/// </summary>
		private static void Send(HttpWebRequest request, byte[] body, XmlDocument outDom)
		{
			string text;
			int status;
			try
			{
				request.ContentLength = body.Length;
				using (Stream stream = request.GetRequestStream())
				{
					stream.Write(body, 0, body.Length);
				}
				HttpWebResponse response;
				try
				{
					response = (HttpWebResponse)request.GetResponse();
				}
				catch (WebException e) when (e.Response != null)
				{
					response = (HttpWebResponse)e.Response;
				}
				using (response)
				using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
				{
					status = (int)response.StatusCode;
					text = reader.ReadToEnd();
				}
			}
			catch (WebException e)
			{
				Item.CreateFault(outDom, e.Message);
				return;
			}
			try
			{
				outDom.LoadXml(text);
			}
			catch (XmlException)
			{
				Item.CreateFault(outDom, string.Format(CultureInfo.InvariantCulture, "The server answered with status {0} and no XML: {1}", status, text));
			}
		}
	}
}
