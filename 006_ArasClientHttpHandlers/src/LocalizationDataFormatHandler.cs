using System;
using System.Web;
using System.Collections.Specialized;
using Aras.Client.HttpHandlers.MetaDataInfo;
using System.Web.Caching;

namespace Aras.Client.HttpHandlers
{
	/// <summary>
	/// Processes http requests for localization data (date, time and plural formatting functions)
	/// by returning json data received as an input.
	/// for example: 	/Client/LocalizationDataFormatHandler.ashx?type=date&locale=ru-ru
	/// </summary>
	public class LocalizationDataFormatHandler : IHttpHandler
	{
		#region IHttpHandler Members

		public bool IsReusable
		{
			get { return true; }
		}
		/// <summary>
		/// this handler processes requests for localization data (date, time and plural formatting rules)
		/// following format is used to specify needed localization data in the url like: ?type=date&;locale=uk-ru
		/// client will get localization data as json string
		/// if parameter locale given (ISO 639 and ISO 3166) localized data will be returned, as localized percent formatting symbol for uk-ru or
		/// European style date formatting for  fi locale
		/// if locale is not specified or specified culture is not supported returns invariant data as default aras formatting
		/// parameter type indicates target localization formatting type
		/// supported values for type are: date,time, number,currency, plural, percent
		/// </summary>
		public void ProcessRequest(HttpContext context)
		{
            HttpResponse response = context.Response;
            NameValueCollection qs = context.Request.QueryString;
            string type = qs["type"], locale = qs["locale"];

            // Type and locale come straight from the query string and may be absent; FormatHelper
            // decides what an unknown or missing value yields.
            AFormatInfo formatInfo = FormatHelper.GetFormat(type, locale);

			// Output depends only on type and locale, so any cache may keep it for a year.
			response.Cache.SetCacheability(HttpCacheability.Public);
			response.AddHeader("Cache-Control", "public");
			response.Cache.SetExpires(DateTime.Now.AddYears(1));
			response.Cache.SetValidUntilExpires(true);
			// The max-age is one year in seconds: 365 * 24 * 60 * 60 = 31,536,000. It is formatted
			// with the invariant culture so the header never picks up locale digit grouping.
			response.Cache.AppendCacheExtension(string.Format(System.Globalization.CultureInfo.InvariantCulture, "max-age={0}", 365 * 24 * 60 * 60));
            
            // The body comes from DataContractJsonSerializer, which ToJson decodes as UTF-8,
            // matching the declared charset.
            response.ContentType = "application/json; charset=utf-8";
            response.Write(formatInfo.ToJson());
            response.End();
		}

		#endregion


	}
}
