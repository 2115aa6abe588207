/*
 * Turns the incoming request's cookies into System.Net cookies for forwarding. This happens only
 * when the host is a name rather than an IP address and an SMSESSION cookie is present; otherwise
 * the collection comes back empty.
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
		internal static CookieCollection GetCookieCollectionFromRequest(HttpRequest request, bool ignoreAspSession)
		{
			CookieCollection cookies = new CookieCollection();
			HttpCookieCollection cookieCollection = request.Cookies;
			if (!IsHostIP(request.Url.Host) && HasSmsessionCookie(cookieCollection))
			{
				for (int i = 0; i < cookieCollection.Count; i++)
				{
					HttpCookie cookie = cookieCollection.Get(i);
					if (ignoreAspSession && (cookie.Name == "ASP.NET_SessionId"))
						continue;

					// Example: host "app.example.com" gives domain ".example.com"; a host with no
					// dot, or with a dot only in first place, copies no cookies.
					if (request.Url.Host.IndexOf(".", StringComparison.Ordinal) > 0)
					{
						Cookie cookieObject = new Cookie();
						cookieObject.Domain = request.Url.Host.Remove(0, request.Url.Host.IndexOf(".", StringComparison.Ordinal));
						cookieObject.Expires = cookie.Expires;
						cookieObject.Name = cookie.Name;
						cookieObject.Path = cookie.Path;
						cookieObject.Secure = cookie.Secure;
						cookieObject.Value = cookie.Value;
						cookies.Add(cookieObject);
					}
				}
			}
			return cookies;
		}

		private static bool IsHostIP(string host)
		{
			// Resolves the host through DNS and counts it as an IP when its own text is among the
			// resolved addresses, as it is when a literal address is given.
			IEnumerable<string> addrsesses = Dns.GetHostAddresses(host).Select(item => item.ToString());
			return addrsesses.Contains(host);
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
