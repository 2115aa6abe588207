/*
 * Copies an ASP.NET request's cookies into a System.Net CookieCollection, scoped to the parent
 * domain of the request host, so they can be sent on another request. The copy happens only when
 * the host is a name rather than an IP address and the request carries an SMSESSION cookie; in
 * every other case the result is empty.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Web;

namespace Aras.Utils
{
    internal static class HttpUtilities
    {
        internal static CookieCollection GetCookieCollectionFromRequest(HttpRequest request, bool ignoreAspSession = false)
        {
            CookieCollection networkCookies = new CookieCollection();
            HttpCookieCollection cookieCollection = request.Cookies;

            if (!IsHostIP(request.Url.Host) && HasSmsessionCookie(cookieCollection))
            {
                for (int i = 0; i < cookieCollection.Count; i++)
                {
                    var cookie = cookieCollection.Get(i);
                    // When ignoreAspSession is set, the ASP.NET_SessionId cookie is left out.
                    // Names are matched case-sensitively.
                    if (!(ignoreAspSession && cookie.Name == "ASP.NET_SessionId"))
                    {
                        // The domain is the host from its first dot onward, so app.example.com
                        // gives .example.com. A host with no dot, such as localhost, or one that
                        // starts with a dot, adds no cookies.
                        if (request.Url.Host.IndexOf(".", StringComparison.Ordinal) > 0)
                        {
                            var netCookie = new System.Net.Cookie
                                {
                                    Domain = request.Url.Host.Remove(0,
                                        request.Url.Host.IndexOf(".", StringComparison.Ordinal)),
                                    Expires = cookie.Expires,
                                    Name = cookie.Name,
                                    Path = cookie.Path,
                                    Secure = cookie.Secure,
                                    Value = cookie.Value
                                };

                            networkCookies.Add(netCookie);
                        }
                    }
                }
            }
            return networkCookies;
        }

        private static bool IsHostIP(string host)
        {
            // An IP literal comes back as an address that prints as the host string, so Contains
            // returns true. A host name is resolved through DNS, which throws if the name cannot
            // be resolved.
            var hostIpV4 = Dns.GetHostAddresses(host);
            var strings = hostIpV4.Select(item => item.ToString());
            return strings.Contains(host);
        }

        private static bool HasSmsessionCookie(HttpCookieCollection cookieCollection)
        {
            for (int i = 0; i < cookieCollection.Count; i++)
            {
                if (cookieCollection[i].Name == "SMSESSION")
                {
                    return true;
                }
            }

            return false;
        }
    }
}
