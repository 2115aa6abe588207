/*
 * Holds prepared views in the shared ASP.NET runtime cache so the same browser can fetch each one
 * a single time. Storing a view sets an HttpOnly cookie named from the template plus a random
 * GUID, with a SHA-256 hash of the caller's key as its value. The cache entry sits under the
 * cookie name. Retrieval scans the request's token cookies for a matching hash, returns the view,
 * then deletes the entry and expires the cookie.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Web;
using System.Web.Caching;
using System.Web.Mvc;
using Aras.Cryptography;

namespace Controllers
{
	public abstract class CacheableController : Controller
	{
		protected virtual int DataExpirationDuration
		{
			get { return 60; }
		}

		protected virtual string TokenCookieNameTemplate
		{
			get { return "FormCache_Token"; }
		}

		protected void AddViewToCache(string uniqueId, ViewResult data)
		{
			HttpCookie tokenCookie = CreateTokenCookie(uniqueId);
			Response.Cookies.Add(tokenCookie);
			// Expiration is sliding: each access within DataExpirationDuration (60 seconds by
			// default) keeps the entry alive. NotRemovable blocks eviction under memory pressure
			// but not this expiry.
			HttpRuntime.Cache.Add(tokenCookie.Name, data, null, Cache.NoAbsoluteExpiration, TimeSpan.FromSeconds(DataExpirationDuration),
							  CacheItemPriority.NotRemovable, null);
		}

		protected ViewResult GetViewFromCache(string uniqueId)
		{
			ViewResult result = null;
			string resultKey = null;
			foreach (HttpCookie tokenCookie in GetTokenCookies())
			{
				// Cookies whose entries have already expired are expired in the response, so the
				// browser drops them.
				if (HttpRuntime.Cache.Get(tokenCookie.Name) == null)
				{
					SetCookieExpired(tokenCookie);
					Response.SetCookie(tokenCookie);
					continue;
				}
				// If several cookies match, the last one wins and the others stay in place.
				if (tokenCookie.Value == ComputeKeyHash(uniqueId))
				{
					result = HttpRuntime.Cache.Get(tokenCookie.Name) as ViewResult;
					resultKey = tokenCookie.Name;
				}
			}
			if (result != null)
			{
				HttpRuntime.Cache.Remove(resultKey);
				HttpCookie tokenCookie = Request.Cookies[resultKey];
				SetCookieExpired(tokenCookie);
				Response.SetCookie(tokenCookie);
			}
			return result;
		}

		private HttpCookie CreateTokenCookie(string hashId)
		{
			// For example, "FormCache_Token_" followed by the 32 hex digits that ToString("N")
			// produces.
			string cookieName = String.Format(CultureInfo.InvariantCulture, "{0}_{1}", TokenCookieNameTemplate, SecureGuid.NewGuid().ToString("N"));
			return new HttpCookie(cookieName, ComputeKeyHash(hashId)) {HttpOnly = true};
		}

		private static void SetCookieExpired(HttpCookie tokenCookie)
		{
			if (tokenCookie == null)
			{
				throw new ArgumentNullException("tokenCookie");
			}
			// 1 January 1970 UTC lies in the past, so the browser deletes the cookie on receipt.
			DateTime localExpiredDateTime = DateTime.SpecifyKind(new DateTime(1970, 1, 1), DateTimeKind.Utc);
			tokenCookie.Expires = localExpiredDateTime.ToLocalTime();
			tokenCookie.HttpOnly = true;
		}

		[SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")]
		private IList<HttpCookie> GetTokenCookies()
		{
			List<HttpCookie> tokens = new List<HttpCookie>();
			foreach (string tokenKey in Request.Cookies)
			{
				// The prefix match ignores case.
				if (tokenKey.StartsWith(TokenCookieNameTemplate, StringComparison.OrdinalIgnoreCase))
				{
					tokens.Add(Request.Cookies[tokenKey]);
				}
			}
			return tokens;
		}

		private static string ComputeKeyHash(string key)
		{
			using (SHA256 keyHash = SHA256.Create())
			{
				byte[] hashBytes = keyHash.ComputeHash(Encoding.UTF8.GetBytes(key));
				return Convert.ToBase64String(hashBytes);
			}
		}
	}
}
