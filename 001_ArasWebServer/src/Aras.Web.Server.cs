/*
 * Four ASP.NET pages each do their work in OnLoad. DbList and ServerInfo write uncached UTF-8 XML.
 * InnovatorServer and ServerInfo wrap the request in a CallContext and run the pre-main startup
 * step first. WinInetHelper answers 401 when a header asks for it.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.Security;
using Aras.Server.Core;

namespace Aras.Web.Server
{
	public class DbList : System.Web.UI.Page
	{
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad (e);

			Response.ContentType = "text/xml";
			Response.Charset = "utf-8";
			// Zero expiry keeps clients from caching the XML.
			Response.Expires = 0;

			InnovatorServerConfig config = InnovatorServerConfig.GetServerConfig();

			Response.Write(config.GetDBListAsXml());
		}
	}

	public class InnovatorServer : System.Web.UI.Page
	{
		protected override void OnLoad(EventArgs e)
		{
			// The using block disposes the context once handling ends, even on exceptions.
			using(CallContext cc = new CallContext(this.Context))
			{
				cc.Startup.InnovatorServerPreMain();
				cc.Startup.InnovatorServerMain();
			}
		}
	}

	public class ServerInfo : System.Web.UI.Page
	{
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad (e);

			Response.ContentType = "text/xml";
			Response.Charset = "utf-8";
			Response.Expires = 0;
			
			using(CallContext cc = new CallContext(this.Context))
			{
				cc.Startup.InnovatorServerPreMain();
				// Only the pre-main step runs here, not the main handler.
				Response.Write(InnovatorApplication.ServerInfoXmlDom(cc).OuterXml);
			}
		}
	}

	public class WinInetHelper : System.Web.UI.Page
	{
		protected override void OnLoad(EventArgs e)
		{
			// The header must equal "1" exactly. A missing header yields null, and the status is
			// left unchanged.
			if("1"==this.Context.Request.Headers["Return401"])
			{
				Response.StatusCode = 401;
			}
		}
	}
}
