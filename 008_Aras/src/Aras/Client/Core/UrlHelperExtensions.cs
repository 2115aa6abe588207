/*
 * Builds content URLs for MVC views and, when the caching module is enabled, inserts a salt
 * segment after the first "/Client/" so that the URLs change when the salt does. The public
 * DebugMode field turns salting off whatever the server config says.
 */
#pragma warning disable 1591

using System;
using System.Diagnostics.CodeAnalysis;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Mvc;

namespace Aras.Client.Core
{
    public static class UrlHelperExtensions
    {
        [SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible")]
        public static bool DebugMode = false;

        /// <summary>
        /// DebugMode takes precedence; otherwise the server config is read on every call.
        /// </summary>
        private static bool UseCachingModule()
        {
            bool result = true;

            if (DebugMode)
            {
                result = false;
            }
            else
            {
                result = ClientConfig.GetServerConfig().UseCachingModule;
            }

            return result;
        }

        public static string ContentWithSalt(this UrlHelper url, string relativeContentPath)
        {
            if (url == null)
            {
                throw new ArgumentNullException("url", "url cannot be a null reference");
            }

            // The path is resolved by UrlHelper.Content first, so the salt is inserted into the
            // application-absolute URL.
            var urlWithoutSalt = url.Content(relativeContentPath);

            if (UseCachingModule())
            {
                // add a salt to url
                var urlWithSalt = AddSaltToUrl(urlWithoutSalt, ClientHttpApplication.FullSaltForCachedContent);

                return urlWithSalt;
            }
            else
            {
                return urlWithoutSalt;
            }
        }

        /// <summary>
        /// Only the first "/Client/" matches, since the lookbehind rejects any occurrence preceded
        /// by another. With salt "abc", "/App/Client/scripts/a.js" becomes
        /// "/App/Client/abc/scripts/a.js". The match ignores case but always writes "/Client/". A
        /// URL without that segment is returned unchanged.
        /// </summary>
        internal static string AddSaltToUrl(string url, string salt)
        {
            return Regex.Replace(
                url,
                "(?<before>(?<!/Client/.*))/Client/(?<after>.*)",
                "${before}/Client/" + salt + "/${after}",
                RegexOptions.IgnoreCase | RegexOptions.Compiled);
        }
    }
}
