/*
 * ASP.NET page that proxies GetNotifications SOAP calls to NotificationServer.aspx under the
 * application root on the same host. On load it first makes sure a proxy session exists: it sends
 * a ValidateUser request once per ASP.NET session and saves the ASP.NET_SessionId from the
 * Set-Cookie header in session state, where the retarget providers pick it up. It then sends the
 * notification and update requests together as one combined request and writes the response body
 * to the page. Requests with any other soapaction get no output from this handler.
 */
using System;
using System.IO;
using System.Net;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.UI;

namespace Aras.Tools
{
	public class ProxyPageHandler : Page
	{
		public ProxyPageHandler()
		{
			Load += UserNotificationsHandler_Load;
		}

		private void ProcessSetCookieHeader(HttpWebResponse response)
		{
			HttpCookieCollection collection = Session["ProxyCookieCollection"] as HttpCookieCollection;
			if (collection == null)
			{
				collection = new HttpCookieCollection();
				Session["ProxyCookieCollection"] = collection;
			}
			else
			{
				// An existing collection is emptied, so only the cookie from the latest response
				// is kept.
				collection.Clear();
			}

			string setCookieHeader = response.Headers["set-cookie"];
			if (string.IsNullOrEmpty(setCookieHeader)) return;
			
			// Example: for "ASP.NET_SessionId=abc123; path=/; HttpOnly" the match is
			// "ASP.NET_SessionId=abc123", which is split into the name and the value "abc123".
			Regex r = new Regex(@"ASP.NET_SessionId" + "=" + @"[^;|.]*");
			Match m = r.Match(setCookieHeader);
			if (m.Success)
			{
				string[] parts = m.Value.Split("=".ToCharArray());
				HttpCookie cookie = new HttpCookie(parts[0], parts[1]);
				cookie.Path = "/";
				cookie.HttpOnly = true;
				collection.Add(cookie);
			}
		}

		private void InitializeProxySession(BaseRetargetProvider initialize_session_provider)
		{
			// The flag is set only after a full round trip; if GetResponse throws, it stays unset
			// and the next load tries again.
			if (Session["InitializeProxySession"] != null) return;

			ProxyHttpWebRequest request = new ProxyHttpWebRequest(initialize_session_provider);
			HttpWebResponse response = (HttpWebResponse)request.GetResponse();
			ProcessSetCookieHeader(response);
			response.Close();
			Session["InitializeProxySession"] = "initialized";
		}

		protected virtual void UserNotificationsHandler_Load(object sender, EventArgs e)
		{
			if (Request.Headers["soapaction"] != "GetNotifications") return;

			UriBuilder uri_builder = new UriBuilder(Request.Url);
			uri_builder.Path = this.Page.ResolveUrl("~/UserNotifications/Auth/NotificationServer.aspx");

			BaseRetargetProvider initialize_session_provider = new InitializeSessionRetargetProvider(Request, uri_builder.Uri);
			InitializeProxySession(initialize_session_provider);

			BaseRetargetProvider notification_provider = new NotificationRetargetProvider(Request, uri_builder.Uri);
			BaseRetargetProvider update_provider = new UpdateRetargetProvider(Request, uri_builder.Uri);

			WebResponse response;
			// A WebException from the combined request ends the handler with an empty body; other
			// exceptions propagate.
			try
			{
				ProxyHttpWebRequest notification_request = new ProxyHttpWebRequest(notification_provider);
				ProxyHttpWebRequest update_request = new ProxyHttpWebRequest(update_provider);
				ProxyHttpWebRequest requests = ProxyHttpWebRequest.CombineRequests(notification_request, update_request);
				response = requests.GetResponse();
			}
			catch (WebException)
			{
				return;
			}
			StreamReader reader = new StreamReader(response.GetResponseStream());
			string result = reader.ReadToEnd();
			Response.Write(result);
		}
	}
}
