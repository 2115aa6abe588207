/*
 * Builds URLs from the Site app setting and sends requests with HttpWebRequest, returning status,
 * body and headers as a tuple. Send posts when a body is given and otherwise makes a GET.
 */
using System.Configuration;
using System.Net;
using System.Text;

namespace Tests.Shared
{
    /// <summary>Requests to the started web applications, at the address the Site setting names.</summary>
    internal static class Site
    {
        internal static string Url(string path)
        {
            // Plain concatenation: because the paths begin with '/', a setting that ends in '/'
            // would give a double slash.
            return ConfigurationManager.AppSettings["Site"] + path;
        }

        /// <summary>Sends a request and returns the status code and the body, also for error statuses.</summary>
        internal static (int Status, string Body, WebHeaderCollection Headers) Send(string path, string body = null, string contentType = "text/xml", WebHeaderCollection headers = null)
        {
            var request = (HttpWebRequest)WebRequest.Create(Url(path));
            if (headers != null) request.Headers.Add(headers);
            if (body != null)
            {
                request.Method = "POST";
                request.ContentType = contentType;
                byte[] bytes = Encoding.UTF8.GetBytes(body);
                using (var stream = request.GetRequestStream()) stream.Write(bytes, 0, bytes.Length);
            }
            HttpWebResponse response;
            // GetResponse throws WebException on 4xx and 5xx statuses, and taking e.Response keeps
            // that status and body. Failures with no response, such as a refused connection, still
            // propagate.
            try { response = (HttpWebResponse)request.GetResponse(); }
            catch (WebException e) when (e.Response != null) { response = (HttpWebResponse)e.Response; }
            using (response)
            using (var reader = new System.IO.StreamReader(response.GetResponseStream(), Encoding.UTF8))
            {
                // The body is decoded as UTF-8 whatever charset the response declares.
                return ((int)response.StatusCode, reader.ReadToEnd(), response.Headers);
            }
        }
    }
}
