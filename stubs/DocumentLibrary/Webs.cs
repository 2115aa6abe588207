// Stand-in for the document-library server's Webs service (_vti_bin/Webs.asmx): the site itself,
// which has no subsites.
using System;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml;

namespace DocumentLibrary
{
	[WebService(Namespace = Webs.Ns)]
	public class Webs : WebService
	{
		internal const string Ns = "http://schemas.microsoft.com/sharepoint/soap/";

		[WebMethod]
		public XmlNode GetWeb(string webUrl)
		{
			string site = Store.SiteUrl(Context.Request);
			if (!string.Equals(webUrl.TrimEnd('/'), site, StringComparison.OrdinalIgnoreCase))
				throw new SoapException("No site at " + webUrl, SoapException.ClientFaultCode);
			XmlElement web = new XmlDocument().CreateElement("Web", Ns);
			web.SetAttribute("Title", Context.Request.ApplicationPath.Trim('/'));
			web.SetAttribute("Url", site);
			return web;
		}

		[WebMethod]
		public XmlNode GetWebCollection()
		{
			// Always empty here, while SharePoint's GetWebCollection lists the site's subsites.
			return new XmlDocument().CreateElement("Webs", Ns);
		}
	}
}
