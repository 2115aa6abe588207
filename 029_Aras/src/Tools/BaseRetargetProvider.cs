/*
 * Base class for objects that build an outgoing HttpWebRequest aimed at DestinationUri from an
 * incoming ASP.NET request. Subclasses build the request in RetargetedRequest and use the two
 * helpers here. InitializeRequestCookies copies cookies saved in session state under
 * "ProxyCookieCollection" onto the request, along with any request cookies that may be forwarded.
 * GetQuery makes request body text by running an embedded XSLT over an empty input document.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Net;
using System.Reflection;
using System.Web;
using System.Web.Security;
using System.Xml;
using System.Xml.Xsl;
using Aras.Net;
using Aras.Utils;

namespace Aras.Tools
{
	internal abstract class BaseRetargetProvider
	{
		public abstract HttpWebRequest RetargetedRequest { get; }
		protected HttpRequest Request { get; set; }
		protected Uri DestinationUri { get; set; }

		public BaseRetargetProvider(HttpRequest Request, Uri uri)
		{
			this.Request = Request;
			DestinationUri = uri;
		}

		protected virtual void InitializeRequestCookies(HttpWebRequest retargeting_request)
		{
			// With no saved collection in session state, it returns at once, so the request
			// cookies below are not copied either.
			HttpCookieCollection cookies = HttpContext.Current.Session["ProxyCookieCollection"] as HttpCookieCollection;
			if (cookies == null) return;

			if (retargeting_request.CookieContainer == null)
				retargeting_request.CookieContainer = new CookieContainer();

			foreach (string cookieName in cookies)
			{
				HttpCookie cookie = cookies[cookieName];
				Cookie oCookie = new Cookie(cookie.Name, cookie.Value);
				oCookie.HttpOnly = cookie.HttpOnly;
				retargeting_request.CookieContainer.Add(this.DestinationUri, oCookie);
			}
			// Adds the incoming request's cookies with ASP.NET_SessionId left out; HttpUtilities
			// decides whether any are copied at all.
			retargeting_request.CookieContainer.Add(this.DestinationUri, HttpUtilities.GetCookieCollectionFromRequest(this.Request, true));
		}

		protected virtual string GetQuery(XsltArgumentList arg_list, string query_xslt_name)
		{
			XslCompiledTransform transf = new XslCompiledTransform();
			XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
			doc.LoadXml("<input/>");
			// Example: "get_message_query.xslt" resolves to the manifest resource
			// "UserNotifications.Data.get_message_query.xslt" in the executing assembly.
			string xsl_resource_name = string.Format(CultureInfo.InvariantCulture, "UserNotifications.Data.{0}", query_xslt_name);
			using (Stream xslResourceStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(xsl_resource_name))
			{
				XmlDocument stylesheet = WindowsAuthenticationHelper.CreateXmlDocument();
				stylesheet.Load(xslResourceStream);
				transf.Load(stylesheet);
				using (StringWriter output = new StringWriter(CultureInfo.CurrentCulture))
				{
					// The <input/> document carries no data, so the output depends only on the
					// stylesheet and arg_list.
					transf.Transform(doc, arg_list, output);
					return output.ToString();
				}
			}
		}
	}
}
