/*
 * Builds the ApplyAML POST for the update query. It uses the same destination, saved session
 * cookies and forwarded headers as the notification request, but its body comes from
 * get_update_query.xslt. Unlike the notification provider, it reads nothing from the incoming body
 * and passes the stylesheet only the SOAP envelope start and end strings. Each read of
 * RetargetedRequest creates a new request and opens its request stream.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Web;
using System.Xml.Xsl;
using Aras.Net;

namespace Aras.Tools
{
	internal class UpdateRetargetProvider : BaseRetargetProvider
	{
		public UpdateRetargetProvider(HttpRequest Request, Uri uri)
			: base(Request, uri)
		{ }

		public override HttpWebRequest RetargetedRequest
		{
			get
			{
				ICookieContainerProvider container_provider = Aras.Net.CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider();
				HttpWebRequest update_request = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(DestinationUri, container_provider);
				update_request.Method = "POST";
				update_request.ContentType = "application/xml";
				// Cookies and headers are set before GetRequestStream, which starts sending the
				// request.
				InitializeRequestCookies(update_request);
				update_request.Headers.Add("authuser", Request.Headers["authuser"]);
				update_request.Headers.Add("locale", Request.Headers["locale"]);
				update_request.Headers.Add("authpassword", Request.Headers["authpassword"]);
				update_request.Headers.Add("soapaction", "ApplyAML");
				update_request.Headers.Add("timezone_name", Request.Headers["timezone_name"]);
				update_request.Headers.Add("database", Request.Headers["database"]);
				using (Stream stream = update_request.GetRequestStream())
				using (StreamWriter output = new StreamWriter(stream, Encoding.Unicode))
				{
					// No user or time parameters are bound, so the query text depends only on the
					// stylesheet and the envelope strings.
					XsltArgumentList args_list = new XsltArgumentList();
					args_list.AddParam("EnvelopeBodyStart", "", @"<SOAP-ENV:Envelope xmlns:SOAP-ENV=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:i18n=""http://www.aras.com/I18N""><SOAP-ENV:Body>");
					args_list.AddParam("EnvelopeBodyEnd", "", @"</SOAP-ENV:Body></SOAP-ENV:Envelope>");
					string query = GetQuery(args_list, "get_update_query.xslt");
					output.Write(query);
					output.Flush();
				}
				return update_request;
			}
		}
	}
}
