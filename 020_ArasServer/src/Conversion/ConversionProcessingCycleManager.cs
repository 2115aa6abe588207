/*
 * Starts the configured conversion task processing cycles once per application, triggered by the
 * first qualifying HTTP request. Requests with no request object or with "notificationserver" in
 * their URL are ignored, as are calls when the "Innovator" configuration section is missing. A
 * lock on the shared flag lets only the first caller through. For each configured cycle, it logs
 * in to an InnovatorServer.aspx URL derived from the request and skips the cycle if login fails.
 * Otherwise it creates the cycle, keeps it in the static list and starts it.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Web;
using Aras.Server.Configuration;
using Aras.IOM;
using Aras.ConversionFramework.Processing;

namespace Aras.Server.Conversion
{
	internal static class ConversionProcessingCycleManager
	{
		private static IList<ConversionTaskProcessingCycle> cycleList = new List<ConversionTaskProcessingCycle>();
        private static object syncObject = new object();
        private static bool IsInitialized = false;

        internal static void StartProcessingCycles(HttpContext context)
        {
            if (context.Request == null)
                return;

            Uri requestUrl = context.Request.Url;
            if (requestUrl.AbsoluteUri.IndexOf("notificationserver", StringComparison.OrdinalIgnoreCase) > -1)
                return;

            InnovatorConfigurationSection innovatorConfig = (InnovatorConfigurationSection)ConfigurationManager.GetSection("Innovator");
            if (innovatorConfig == null)
                return;

            // The check and the set happen together under the lock, so concurrent first requests
            // start the cycles only once. The flag is set before any login, so later requests
            // never retry, even if every login fails.
            lock (syncObject)
            {
                if (IsInitialized)
                    return;

                IsInitialized = true;
            }

            // All cycles share one server URL built from this request; only the database and
            // credentials differ per cycle.
            Uri connectionUrl = BuildRequestUrl(requestUrl);
            foreach (ProcessingCycle pc in innovatorConfig.Conversion.ProcessingCycles)
            {
                HttpServerConnection connection = IomFactory.CreateHttpServerConnection(connectionUrl.AbsoluteUri, pc.DB, pc.User, pc.Password);
                Item loginResult = connection.Login();
                // A failed login skips only this cycle; the remaining configured cycles are still
                // attempted.
                if (loginResult.isError())
                    continue;

                var cycle = new ConversionTaskProcessingCycle(connection, pc.Interval, pc.MaxBatch);
                cycleList.Add(cycle);
                cycle.Start();
            }
        }

        private static Uri BuildRequestUrl(Uri original_url)
        {
            // A URL that already targets the server page is reused as is, including any query
            // string.
            if (original_url.AbsoluteUri.EndsWith("innovatorserver.aspx", StringComparison.OrdinalIgnoreCase))
                return original_url;

            string url = string.Empty;
            string path = original_url.GetLeftPart(UriPartial.Path);
            if (path.Substring(path.LastIndexOf("/", StringComparison.OrdinalIgnoreCase) + 1).Contains("."))
            {
                int length = path.LastIndexOf("/", StringComparison.OrdinalIgnoreCase);
                url = path.Substring(0, length + 1) + "InnovatorServer.aspx";
            }
            else
            {
                if (!path.EndsWith("/", StringComparison.OrdinalIgnoreCase))
                {
                    url = path + "/";
                }
                else
                {
                    url = path;
                }

                url = url + "InnovatorServer.aspx";
            }

            return new Uri(url);
        }
    }
}
