/*
 * Uses the one-shot view cache for license forms. A POST stores the LicenseForm view, with the raw
 * request body as its model, under actionName and activationKey. A GET with the same two values
 * and the token cookie returns that view once as UTF-8 HTML.
 */
using System;
using System.IO;
using System.Text;
using System.Web;
using System.Web.Mvc;

namespace Controllers
{
	public class LicenseController: CacheableController
	{
		[HttpPost]
		public ActionResult PostLicenseForm(string actionName, string activationKey)
		{
			if (actionName == null)
			{
				throw new ArgumentNullException("actionName");
			}
			if (activationKey == null)
			{
				throw new ArgumentNullException("activationKey");
			}

			// The raw body text becomes the view's model.
			string bodyParams = new StreamReader(Request.InputStream).ReadToEnd();
			
			// The object cast selects the View(name, model) overload; a plain string would bind to
			// the master-page name instead.
			ViewResult viewResult = View("LicenseForm", (object)bodyParams);
			string key = GetCacheKey(actionName, activationKey);
			AddViewToCache(key, viewResult);
			return null;
		}

		[HttpGet]
		public ActionResult GetLicenseForm(string actionName, string activationKey)
		{
			if (actionName == null)
			{
				throw new ArgumentNullException("actionName");
			}
			if (activationKey == null)
			{
				throw new ArgumentNullException("activationKey");
			}

			string cacheKey = GetCacheKey(actionName, activationKey);
			ViewResult viewFromCache = GetViewFromCache(cacheKey);
			if (viewFromCache != null)
			{
				Response.Cache.SetCacheability(HttpCacheability.NoCache);
				Response.ContentEncoding = Encoding.UTF8;
				Response.ContentType = "text/html";
				return viewFromCache;
			}
			return new HttpNotFoundResult();
		}
		
		private static string GetCacheKey(string actionName, string activationKey)
		{
			// For example, "activate" and "ABC" give "activate;ABC".
			return actionName + ";" + activationKey;
		}
	}
}
