/*
 * Uploads a stream to a fixed URI with an HTTP PUT. The stream is rewound and sent in 1 KB pieces.
 * The response is read only to detect errors, which are rethrown with the server's status
 * description.
 */
using System;
using System.IO;
using System.Net;
using Aras.Net;

namespace Aras.Utils
{
    internal class FileUpload
    {
        readonly Uri _uri;

        public FileUpload(Uri uri)
        {
            _uri = uri;
        }

        public void UploadFile(Stream file, ICredentials credentials)
        {
            // Rewinding first means the stream must be seekable and is always sent whole from its
            // start.
            file.Seek(0, SeekOrigin.Begin);

            WebRequest webRequest = WindowsAuthenticationHelper.CreateHttpWebRequest(_uri);
            webRequest.Method = "PUT";
            // In WebDAV, Overwrite F asks the server not to replace an existing resource at this
            // URI.
            webRequest.Headers.Add("Overwrite", "F");
            webRequest.Timeout = -1;

            if (credentials != null) webRequest.Credentials = credentials;

            using (Stream outStream = webRequest.GetRequestStream())
            {
                CopyStream(file, outStream);
            }

            try
            {
                // The response is only obtained, to surface an error status, and is then closed
                // without reading its body.
                webRequest.GetResponse().Close();
            }
            catch (WebException wExc)
            {
                if (wExc.Response != null)
                {
                    //If a response is received, then it carries the error status
                    String status = ((HttpWebResponse)wExc.Response).StatusDescription;
                    wExc.Response.Close();
                    throw new WebException(status, wExc);
                }
                // With no response, as after a timeout or connection failure, the original
                // exception is rethrown unchanged.
                throw;
            }
        }


        private static void CopyStream(Stream inStream, Stream outStream)
        {
            byte[] buffer = new byte[1024];
            while (true)
              {
                int read = inStream.Read(buffer, 0, buffer.Length);
                if (read <= 0) break;
                outStream.Write(buffer, 0, read);
              }
        }
    }
}
