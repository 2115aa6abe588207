/*
 * Builds the POST that fetches notifications for a user. The constructor parses the incoming SOAP
 * body at once and keeps CurrentUserID and DateTime from GetNotifications/Parameters.
 * RetargetedRequest then passes those values, plus envelope start and end strings, to
 * get_message_query.xslt and writes the result as an ApplyAML request body. Saved session cookies
 * and the caller's auth headers are sent with it.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Net;
using System.Text;
using System.Web;
using System.Xml;
using System.Xml.Xsl;
using Aras.Net;
using Aras.Utils;

namespace Aras.Tools
{
	internal class NotificationRetargetProvider : BaseRetargetProvider
	{
		#region Nested types

		/// <summary>
		/// Holds the two values taken from a GetNotifications SOAP request.
		/// </summary>
		private class ParameterContainer
		{
			public string CurrentUserID { get; set; }
			public string ClientDateTime { get; set; }

			private void Initialize(XmlDocument document)
			{
				// Envelope and Body are matched by local name, with either the SOAP 1.1 envelope
				// namespace or no namespace, so both qualified and unqualified envelopes are
				// found.
				XmlNode bodynode = document.SelectSingleNode(@"*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]");
				// Child paths are unqualified; if Body, GetNotifications or either parameter is
				// missing, SelectSingleNode returns null and the next access throws
				// NullReferenceException.
				XmlNode user_node = bodynode.SelectSingleNode("GetNotifications/Parameters/CurrentUserID");
				XmlNode dt_node = bodynode.SelectSingleNode("GetNotifications/Parameters/DateTime");
				CurrentUserID = user_node.InnerText;
				ClientDateTime = dt_node.InnerText;
			}

			[SuppressMessage("Microsoft.Performance", "CA1811")]
			public ParameterContainer(string xml)
			{
				XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
				doc.LoadXml(xml);
				Initialize(doc);
			}

			public ParameterContainer(Stream stream)
			{
				XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
				doc.Load(stream);
				Initialize(doc);
			}

		}
		#endregion


		private ParameterContainer Parameters { get; set; }


		public NotificationRetargetProvider(HttpRequest Request, Uri uri)
			: base(Request, uri)
		{
			// Reads Request.InputStream from its current position when the provider is
			// constructed, not when the request is built.
			Parameters = new ParameterContainer(Request.InputStream);
		}

		public override HttpWebRequest RetargetedRequest
		{
			get
			{
				ICookieContainerProvider container_provider = Aras.Net.CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider();

				HttpWebRequest notification_request = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(DestinationUri, container_provider);
				notification_request.Method = "POST";
				notification_request.ContentType = "application/xml";
				// Cookies and headers must all be in place before GetRequestStream below starts
				// sending the request.
				InitializeRequestCookies(notification_request);

				notification_request.Headers.Add("authuser", Request.Headers["authuser"]);
				notification_request.Headers.Add("locale", Request.Headers["locale"]);
				notification_request.Headers.Add("authpassword", Request.Headers["authpassword"]);
				notification_request.Headers.Add("soapaction", "ApplyAML");
				notification_request.Headers.Add("timezone_name", Request.Headers["timezone_name"]);
				notification_request.Headers.Add("database", Request.Headers["database"]);

				using (Stream stream = notification_request.GetRequestStream())
				using (StreamWriter output = new StreamWriter(stream, Encoding.Unicode))
				{
					XsltArgumentList args_list = new XsltArgumentList();
					// The client's user ID and time are passed to the stylesheet as string
					// parameters with an empty namespace URI.
					args_list.AddParam("CurrentUserID", "", Parameters.CurrentUserID);
					args_list.AddParam("DateTime", "", Parameters.ClientDateTime);
					args_list.AddParam("EnvelopeBodyStart", "", @"<SOAP-ENV:Envelope xmlns:SOAP-ENV=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:i18n=""http://www.aras.com/I18N""><SOAP-ENV:Body>");
					args_list.AddParam("EnvelopeBodyEnd", "", @"</SOAP-ENV:Body></SOAP-ENV:Envelope>");
					string query = GetQuery(args_list, "get_message_query.xslt");
					output.Write(query);
					output.Flush();
				}
				return notification_request;
			}
		}
	}
}
