/*
 * Builds a POST to the destination that asks it to validate the user. The body is an empty
 * ValidateUser SOAP envelope, and the caller's authuser, authpassword, locale, timezone_name and
 * database headers are copied across. ProxyPageHandler sends it once per session so that the
 * session cookie in its response can be saved for later requests.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Web;
using Aras.Net;

namespace Aras.Tools
{
	internal class InitializeSessionRetargetProvider : BaseRetargetProvider
	{
		public InitializeSessionRetargetProvider(HttpRequest Request, Uri uri)
			: base(Request, uri)
		{ }

		public override HttpWebRequest RetargetedRequest
		{
			get
			{
				ICookieContainerProvider container_provider = Aras.Net.CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider();
				HttpWebRequest initial_request = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(this.DestinationUri, container_provider);
				initial_request.Method = "POST";
				initial_request.ContentType = "application/xml";
				// Unlike the other providers, it attaches no saved session cookies; the request
				// only has the container the factory supplies.
				initial_request.Headers.Add("authuser", this.Request.Headers["authuser"]);
				initial_request.Headers.Add("locale", this.Request.Headers["locale"]);
				initial_request.Headers.Add("authpassword", this.Request.Headers["authpassword"]);
				initial_request.Headers.Add("timezone_name", this.Request.Headers["timezone_name"]);
				initial_request.Headers.Add("database", this.Request.Headers["database"]);
				initial_request.Headers.Add("soapaction", "ValidateUser");
				// Each read of the property builds a new request and opens its request stream, so
				// read it only once per send.
				using (Stream stream = initial_request.GetRequestStream())
				{
					StreamWriter output = new StreamWriter(stream, Encoding.Unicode);
					output.Write(@"<SOAP-ENV:Envelope xmlns:SOAP-ENV=""http://schemas.xmlsoap.org/soap/envelope/""><SOAP-ENV:Body><ValidateUser></ValidateUser></SOAP-ENV:Body></SOAP-ENV:Envelope>");
					output.Close();
				}
				return initial_request;
			}
		}
	}
}
