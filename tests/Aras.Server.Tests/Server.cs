using System.IO;
using System.Web;
using System.Web.SessionState;
using Aras.Server.Core;
using Xunit;

// HttpContext.Current is set by some tests, and the server configuration cache only works without it.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Aras.Server.Tests
{
    /// <summary>
    /// A request context with a session, as ASP.NET hands one to the server pages, and an error
    /// lookup that answers the message name (the database that holds the texts is not here).
    /// </summary>
    internal static class Server
    {
        internal static HttpContext NewHttpContext()
        {
            var context = new HttpContext(new HttpRequest("", "http://127.0.0.1/Server/InnovatorServer.aspx", ""), new HttpResponse(new StringWriter()));
            SessionStateUtility.AddHttpSessionStateToContext(context, new HttpSessionStateContainer("s1", new SessionStateItemCollection(),
                new HttpStaticObjectsCollection(), 20, true, HttpCookieMode.UseCookies, SessionStateMode.InProc, false));
            return context;
        }

        internal static CallContext NewCallContext()
        {
            var callContext = new CallContext(NewHttpContext());
            callContext.DB.DatabaseName = "Test";
            return callContext;
        }

        internal sealed class MessageNames : IErrorLookup
        {
            public string Lookup(string name) { return name; }
            public string Lookup(string name, string par1) { return name; }
            public string Lookup(string name, string par1, string par2) { return name; }
            public string Lookup(string name, object par1, string par2, string par3) { return name; }
            public string Lookup(string name, params object[] parameters) { return name; }
        }
    }
}
