/*
 * Configures the web application at startup: it registers URL routes for modules, solutions, time
 * zone lookups and tests, and replaces the MVC view engines with one custom Razor engine. It also
 * exposes two static strings, the executing assembly's version and a salt token built from server
 * configuration. Each is computed on first read and cached in a static field for the life of the
 * app domain.
 */
using System;
using System.Reflection;
using System.Web;
using System.Web.Mvc;
using System.Web.Routing;
using System.ComponentModel.Design;

namespace Aras.Client.Core
{
    public class ClientHttpApplication : HttpApplication
    {
        protected virtual void Application_Start()
        {
            // The Form and License routes sit ahead of the generic Modules/{module}/{view}
            // pattern, which would also match their URLs, and the bare tests route sits ahead of
            // Tests/{view}. Routes are tried in table order, so reordering would hand those
            // requests to the generic controllers.
            RouteTable.Routes.MapCustomRoute(RouteType.Modules, "ControllerForTests", "tests",
                new { controller = "Test", action = "PostForm", module = "aras.innovator.core.Form" });
            RouteTable.Routes.MapCustomRoute(RouteType.Modules, "aras.innovator.core.Form", "Modules/aras.innovator.core.Form/{action}",
                new { controller = "Form", module = "aras.innovator.core.Form" });
            RouteTable.Routes.MapCustomRoute(RouteType.Modules, "aras.innovator.core.License", "Modules/aras.innovator.core.License/{action}",
                new { controller = "License", module = "aras.innovator.core.License" });
            RouteTable.Routes.MapCustomRoute(RouteType.Modules, "DefaultModules", "Modules/{module}/{view}",
                new { controller = "Modules", action = "Index", view = UrlParameter.Optional });
            RouteTable.Routes.MapCustomRoute(RouteType.Solutions, "DefaultSolutions", "Solutions/{solution}/{view}",
                new { controller = "Solutions", action = "Index", view = UrlParameter.Optional });
            RouteTable.Routes.MapCustomRoute(RouteType.TimeZone, "TimeZone", "TimeZone/{action}",
                new { controller = "TimeZone" });
            RouteTable.Routes.MapCustomRoute(RouteType.Tests, "Tests", "Tests/{view}",
                new { controller = "Tests", action = "Index", view = UrlParameter.Optional });

            // Clearing first removes the built-in engines, so views resolve only through the
            // custom engine.
            ViewEngines.Engines.Clear();
            ViewEngines.Engines.Add(new InnovatorRazorViewEngine());           
        }
        private static string _salt;
        private static string _clientVersion;

        public static string ClientVersion
        {
            get
            {
                if (_clientVersion == null)
                {
                    var assembly = Assembly.GetExecutingAssembly();
                    var name = assembly.GetName();
                    var version = name.Version;
                    // Version.ToString gives all four parts, for example 1.2.3.4.
                    _clientVersion = version.ToString();
                }
                return _clientVersion;
            }
        }

        public static string FullSaltForCachedContent
        {
            get
            {
                if (_salt == null)
                {
                    var config = ClientConfig.GetServerConfig();
                    // Example: a salt of ab cd is URL-encoded to ab+cd, giving X-salt=ab+cd-X;
                    // once cached, a later configuration change is not seen.
                    _salt = "X-salt=" + HttpUtility.UrlEncode(config.SaltForCachedUrls) + "-X";
                }

                return _salt;
            }
        }
    }
}
