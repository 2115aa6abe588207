// Part of the stand-in for the ASP.NET state service (see FileSessionStateStore.cs): Mono limits
// the session cookie to the application's path (/Server), so the report server (/ReportServer)
// would not get it; this id manager writes the same cookie for the whole site.
using System.Web;
using System.Web.Configuration;
using System.Web.SessionState;

namespace SharedSessionState
{
    public sealed class RootPathSessionIDManager : SessionIDManager, ISessionIDManager
    {
        void ISessionIDManager.SaveSessionID(HttpContext context, string id, out bool redirected, out bool cookieAdded)
        {
            SaveSessionID(context, id, out redirected, out cookieAdded);
            if (cookieAdded)
            {
                var config = (SessionStateSection)WebConfigurationManager.GetSection("system.web/sessionState");
                context.Response.Cookies[config.CookieName].Path = "/";
            }
        }
    }
}
