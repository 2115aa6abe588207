/*
 * Strips a salt segment from request URLs and adjusts caching of the response. BeginRequest looks
 * for a "/X-salt=" segment, marks the request in HttpContext.Items under "isRedirected" and, when
 * needed, "noCache", then either redirects login pages to the unsalted URL or rewrites the path in
 * place. EndRequest reads those same Items keys to choose between long-lived public cache headers
 * and disabled caching. Requests without the salt segment pass through both handlers unchanged.
 */
using System;
using System.Web;
using System.Text.RegularExpressions;

namespace Aras.Client.Core
{    
    public class CachingModule : IHttpModule
    {
        #region IHttpModule Members

        public void Dispose()
        {
        }

        public void Init(HttpApplication context)
        {
            if (context != null)
            {
                context.BeginRequest += BeginRequestHandler;
                context.EndRequest += EndRequestHandler;
            }
        }

        #endregion

        private static void BeginRequestHandler(object sender, EventArgs e)
        {
            var application = sender as HttpApplication;
            if (application != null)
            {
                var context = application.Context;
                string rawUrl = context.Request.RawUrl;
                if (-1 != rawUrl.IndexOf("/X-salt=", StringComparison.OrdinalIgnoreCase))
                {
                    var url = RemoveSaltFromPath(rawUrl);
                    // EndRequest treats this marker as the only sign that the module handled the
                    // request.
                    context.Items.Add("isRedirected", true);

                    // Any URL containing LOGIN.ASPX gets a real 307 redirect to the unsalted URL
                    // instead of a rewrite, so the browser then requests the plain path. Storing
                    // noCache as false keeps EndRequest from entering either cache branch.
                    if (rawUrl.ToUpperInvariant().Contains("LOGIN.ASPX") || rawUrl.ToUpperInvariant().Contains("IOMLOGIN.ASPX"))
                    {
                        context.Response.Status = "307 Temporary Redirect";
                        context.Response.AddHeader("Location", url);
                        context.Items.Add("noCache", false);
                        // CompleteRequest skips the remaining events and the handler and goes
                        // straight to EndRequest, where the 307 status and the stored false value
                        // match neither branch.
                        application.CompleteRequest();
                    }
                    else
                    {
                        // The HttpRequest indexer searches the query string, form, cookies and
                        // server variables; only "noCache", in any casing, sets the flag.
                        if (context.Request["arasCacheControl"] != null && string.Equals(context.Request["arasCacheControl"], "noCache", StringComparison.OrdinalIgnoreCase))
                        {
                            context.Items.Add("noCache", true);
                        }

                        context.RewritePath(url);
                    }
                }
            }
        }

        private static void EndRequestHandler(object sender, EventArgs e)
        {
            var application = sender as HttpApplication;
            if (application == null || application.Context.Items["isRedirected"] == null)
            {
                return;
            }

            var context = application.Context;
            // Public cache headers go only on 200 responses to salted requests that stored no
            // noCache key. A request that asked for noCache gets NoCache whatever its status.
            if (context.Response.StatusCode == 200 && !context.Items.Contains("noCache"))
            {
                SetCacheHeaders(context);
            }
            else if (context.Items.Contains("noCache") && (bool)context.Items["noCache"])
            {
                context.Response.Cache.SetCacheability(HttpCacheability.NoCache);
            }
        }

        internal static void SetCacheHeaders(HttpContext context)
        {
            var cachePolicy = context.Response.Cache;
            cachePolicy.SetCacheability(HttpCacheability.Public);
            // The max age is the length of the coming year: 366 days when a 29 February falls
            // after today and up to the same date next year, otherwise 365.
            long ticks = (DateTime.Today.AddYears(1) - DateTime.Today).Ticks;
            TimeSpan maxAge = new TimeSpan(ticks);
            cachePolicy.SetMaxAge(maxAge);
        }

        private static string RemoveSaltFromPath(string path)
        {
            return SaltRegex.Replace(path, @"/");
        }

        private static readonly Regex SaltRegex = new Regex(@"\/X-salt=[\w.\-]+(\d{1,}\.){3}\d{1,}-X\/", RegexOptions.Compiled);
    }
}
