/*
 * Streams a remote file into an ASP.NET response. DownloadFile just forwards to
 * WriteFileToResponse. That method makes a request with no timeout, turns a failed request into a
 * WebException carrying the server's status description, then clears the response and copies the
 * body across in 8 KB pieces.
 */
using System;
using System.Globalization;
using System.IO;
using System.Net;
using Aras.Net;

namespace Aras.Utils
{
    internal static class FileDownload
    {
        internal static void DownloadFile(Uri uri, System.Web.HttpResponse response, ICredentials cred)
        {
            WriteFileToResponse(uri, response, cred);
        }

        private static void WriteFileToResponse(Uri uri, System.Web.HttpResponse response, ICredentials cred)
        {
            HttpWebRequest request = WindowsAuthenticationHelper.CreateHttpWebRequest(uri);
            // -1 means no timeout, so large files aren't cut off by the default 100-second limit.
            request.Timeout = -1;
            if (cred != null) request.Credentials = cred;
            WebResponse objResponse = null;

            try
            {
                objResponse = request.GetResponse();
            }
            catch (WebException wexc)
            {
                string message = "Server Error: ";
                if (wexc.Response != null)
                {
                    // The error response is closed to free its connection before the new exception
                    // is thrown, and the original exception is kept as the inner one.
                    message += ((HttpWebResponse)wexc.Response).StatusDescription;
                    wexc.Response.Close();
                }
                else
                {
                    message += wexc.Message;
                }
                throw new WebException(message, wexc); // don't hide exception; but let it bubble up.
            }
            
            try
            {
                Stream responseStream = objResponse.GetResponseStream();
                // Clearing drops anything already buffered, so the file is the only body content.
                response.Clear();
                // A response without a length (such as a chunked one) is passed on without one.
                if (objResponse.ContentLength >= 0)
                    response.AddHeader("Content-Length", objResponse.ContentLength.ToString(CultureInfo.InvariantCulture));
                const int chunkSize = 8192;
                var chunk = new byte[chunkSize];
                while (true)
                {
                    // Read returns 0 only at the end of the stream, and it may return fewer bytes
                    // than asked for, so only bytesRead bytes are written.
                    int bytesRead = responseStream.Read(chunk, 0, chunkSize);
                    if (bytesRead == 0)
                        break;

                    response.OutputStream.Write(chunk, 0, bytesRead);
                }
            }
            finally
            {
                // Closing the response also releases its stream and connection.
                objResponse.Close();
            }
        }
    }
}
