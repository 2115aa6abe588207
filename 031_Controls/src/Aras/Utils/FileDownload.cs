/*
 * Saves a URL's response body to a file. Each request in flight sits in one shared list, so
 * StopAll can abort them all from another thread. A request leaves the list when its download
 * ends, whether it succeeds or fails.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;

namespace Aras.Utils
{
    /// <summary>
    /// Saves what a server address answers into a local file. Downloads under way can be stopped
    /// from another thread.
    /// </summary>
    internal static class FileDownload
    {
        private static readonly List<WebRequest> running = new List<WebRequest>();

        internal static void DownloadFile(Uri uri, string path, List<IClientData> clientData, ICredentials credentials)
        {
            HttpWebRequest request = ClientRequest.Create(uri, clientData, credentials);
            // The request is registered before its response is awaited, so a StopAll during the
            // wait aborts it too.
            lock (running) running.Add(request);
            try
            {
                using (WebResponse response = ClientRequest.GetResponse(request))
                using (Stream input = response.GetResponseStream())
                using (FileStream output = File.Create(path))
                    input.CopyTo(output);
            }
            finally
            {
                lock (running) running.Remove(request);
            }
        }

        internal static void StopAll()
        {
            // Abort makes the blocked GetResponse or read in DownloadFile throw. Its finally
            // removes the entry once this lock is released.
            lock (running)
                foreach (WebRequest request in running) request.Abort();
        }
    }
}
