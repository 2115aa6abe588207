/*
 * Returns the named time-zone data files from the zoneinfo script folder as one ASCII response, in
 * the order of the comma-separated tzFileNames query value.
 */
using System;
using System.Text;
using System.Web;
using System.IO;

namespace Aras.Client.HttpHandlers
{
    public class TimeZoneMappingHandler : IHttpHandler
    {

        public bool IsReusable
        {
            // Holds no instance state, so one handler may serve many requests.
            get { return true; }
        }

        public void ProcessRequest(HttpContext context)
        {
            HttpRequest request = context.Request;
            HttpResponse response = context.Response;
            HttpServerUtility server = context.Server;
            string tzFileNamesString = server.UrlDecode(request.QueryString["tzFileNames"]);

            foreach (string tzFileName in tzFileNamesString.Split(','))
            {
                // GetFileName keeps only the last path segment, so "a/b" reads b from that folder.
                string tzFileFullPath = context.Server.MapPath(Path.Combine("../javascript/dojox/date/zoneinfo/", Path.GetFileName(tzFileName)));
                var fileData = File.ReadAllText(tzFileFullPath, System.Text.Encoding.ASCII);
                response.ContentEncoding = System.Text.Encoding.ASCII;
                response.Write(fileData);
            }

            response.End();
        }
    }
}
