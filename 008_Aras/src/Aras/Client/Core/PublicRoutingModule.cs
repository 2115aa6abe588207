/*
 * Rewrites requests for a fixed set of virtual file names to the handlers that serve them, but
 * only when the UsePublicRoutingModule app setting exists. Init attaches the BeginRequest handler,
 * which matches only the last segment of the URL path. Known names are rewritten to a target
 * resolved against the request's own directory, two stylesheet names pass through untouched, and
 * every other name gets a 404.
 */
using System;
using System.Web;
using System.IO;

namespace Aras.Client.Core
{
    public class PublicRoutingModule : IHttpModule
    {
        private static void BeginRequestHandler(object sender, EventArgs e)
        {
            // Only the presence of the setting counts; any value, even "false", turns routing on.
            if (System.Configuration.ConfigurationManager.AppSettings["UsePublicRoutingModule"] == null)
            {
                return;
            }
            var application = sender as HttpApplication;
            if (application != null)
            {
                var context = application.Context;
                HttpRequest request = context.Request;
                string cachedPagePath = "";
                // Upper-casing makes the match case-insensitive; a name such as VirtualGetForm has
                // no extension and matches as it is.
                string pageName = Path.GetFileName(request.Url.AbsolutePath).ToUpperInvariant();
                switch (pageName)
                {
                    case "DOJO.JS":
                        cachedPagePath = "../javascript/include.aspx?classes=/dojo.js";
                        break;
                    case "DEFAULTDOJOCONFIG.JS":
                        cachedPagePath = "../javascript/include.aspx?files=arasStubForDojoInit";
                        break;
                    case "GRIDDEPENDENCIES.JS":
                        cachedPagePath = "../javascript/include.aspx?classes=XmlDocument";
                        break;
                    case "CONTROLS.CSS":
                    case "HTMLEDITOR.CSS":
                        // These two stylesheets are served without rewriting.
                        return;
                    case "VIRTUALGETFORM":
                        cachedPagePath = "../Modules/aras.innovator.core.Form/GetForm";
                        break;
                    case "VIRTUALGETLICENSEFORM":
                        cachedPagePath = "../Modules/aras.innovator.core.License/GetLicenseForm";
                        break;
                }

                if (!String.IsNullOrEmpty(cachedPagePath))
                {
                    // Resolves the target against the request's directory; for example,
                    // /app/scripts/dojo.js becomes /app/javascript/include.aspx?classes=/dojo.js.
                    var scriptPath = new Uri(request.Url, ".");
                    var newPath = new Uri(scriptPath, cachedPagePath);
                    context.RewritePath(newPath.PathAndQuery);
                }
                else
                {
                  // Every other file name that reaches this handler fails with 404.
                  throw new HttpException(404, "Page not Found");
                }
            }
        }

        public void Dispose()
        {
        }

        public void Init(HttpApplication context)
        {
            if (context != null)
            {
                context.BeginRequest += BeginRequestHandler;
            }
        }
    }
}
