/*
 * Hosts an ASP.NET application at the virtual path /Server in an application domain of its own and
 * sends it hand-built POST requests. Create answers a proxy to the PageHost living in that domain.
 * Post wraps the page, port, headers and body in a Request, hands it to HttpRuntime, waits for the
 * request to end and returns what the response wrote. Request is a SimpleWorkerRequest that
 * overrides the path, port, verb, body and header members, so the runtime sees a full text/xml
 * POST.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace Aras.Tools.UserNotifications.Tests
{
    /// <summary>
    /// Runs a page of an ASP.NET application in this process, as a request that arrived on the
    /// given port: the proxy page sends its own requests to that port, where the test listens.
    /// </summary>
    public class PageHost : MarshalByRefObject
    {
        public static PageHost Create(string appFolder)
        {
            // CreateApplicationHost creates a new domain for the application folder, which is why
            // PageHost derives from MarshalByRefObject and callers reach it through a proxy.
            return (PageHost)ApplicationHost.CreateApplicationHost(typeof(PageHost), "/Server", appFolder);
        }

        public string Post(string page, int port, string[] headers, string body)
        {
            var output = new StringWriter();
            var request = new Request(page, port, headers, Encoding.UTF8.GetBytes(body), output);
            HttpRuntime.ProcessRequest(request);
            // ProcessRequest can return before the page has finished, so Post waits for Done.
            // After 30 seconds it returns whatever has been written so far.
            request.Done.WaitOne(30000);
            return output.ToString();
        }

        private class Request : SimpleWorkerRequest
        {
            private readonly string _path;
            private readonly int _port;
            private readonly string[] _headers;
            private readonly byte[] _body;
            public readonly ManualResetEvent Done = new ManualResetEvent(false);

            public Request(string page, int port, string[] headers, byte[] body, TextWriter output) : base(page, "", output)
            {
                // page is relative: "UserNotifications/ProxyPageHandler.aspx" becomes
                // "/Server/UserNotifications/ProxyPageHandler.aspx".
                _path = "/Server/" + page;
                _port = port;
                _headers = headers;
                _body = body;
            }

            /// <summary>
            /// The port given to Post is reported as the local port; per the class summary, the
            /// proxy page sends its own requests there.
            /// </summary>
            public override int GetLocalPort() { return _port; }
            public override string GetUriPath() { return _path; }
            public override string GetFilePath() { return _path; }
            public override string GetPathInfo() { return ""; }
            /// <summary>
            /// Substring(8) drops the eight characters of "/Server/", mapping the virtual path back
            /// into the application folder.
            /// </summary>
            public override string GetFilePathTranslated() { return Path.Combine(HttpRuntime.AppDomainAppPath, _path.Substring(8)); }
            public override string GetHttpVerbName() { return "POST"; }
            public override byte[] GetPreloadedEntityBody() { return _body; }
            /// <summary>
            /// The whole body is preloaded, so the runtime needs no further reads of the entity
            /// body.
            /// </summary>
            public override bool IsEntireEntityBodyIsPreloaded() { return true; }

            public override string GetKnownRequestHeader(int index)
            {
                if (index == HeaderContentType) return "text/xml";
                // Content-Length is the byte count of the UTF-8 body, which differs from the
                // string length for non-ASCII text.
                if (index == HeaderContentLength) return _body.Length.ToString();
                return base.GetKnownRequestHeader(index);
            }

            public override string[][] GetUnknownRequestHeaders()
            {
                var headers = new List<string[]>();
                // headers holds names and values in turn: {"soapaction", "GetNotifications"}
                // becomes one header, so the array length must be even.
                for (int i = 0; i < _headers.Length; i += 2) headers.Add(new[] { _headers[i], _headers[i + 1] });
                return headers.ToArray();
            }

            public override void EndOfRequest()
            {
                // Done is set only after the base class has ended the request, so Post reads the
                // output once the response is complete.
                base.EndOfRequest();
                Done.Set();
            }
        }
    }
}
