/*
 * Serves rendered forms through a post-then-get exchange. PostForm deserializes AML strings into a
 * FormRenderModel and wraps it in an unexecuted FormInstance ViewResult. It stores that result
 * through the base class's cookie-token cache under a key built from JSInfo. A later GetForm,
 * carrying the same JSInfo fields and the cookie, returns that view once and sets HTTP caching by
 * mode. PostField renders a single field partial at once, and the PDF pair uses the same cache to
 * hand a posted Base64 document back as a download.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Web;
using System.Web.Caching;
using System.Web.Mvc;
using Aras.Common.Cryptography;
using Aras.Cryptography;
using Models;
using Models.AML.ItemTypes;
using Models.AML.ItemTypes.Custom;
using Models.Helpers;
using Controllers;

namespace Aras.Web.Client.Controllers
{
	public class FormController : CacheableController
	{
		[HttpGet]
		public ActionResult Index()
		{
			return View("Index");
		}

		[HttpGet]
		public ActionResult GetForm(JSInfo arguments)
		{
			if (arguments == null)
			{
				throw new ArgumentNullException("arguments");
			}
			if (string.IsNullOrEmpty(arguments.FormId))
			{
				return new HttpNotFoundResult("Form ID is not specified. Please check input data.");
			}
			// The key must match the one PostForm built, field for field; otherwise the lookup
			// misses and a 404 follows.
			string cacheKey = GetCacheKey(arguments);
			// A hit also removes the entry and expires its token cookie, so a second GET for the
			// same form returns 404 until the form is posted again.
			ViewResult viewFromCache = GetViewFromCache(cacheKey);
			if (viewFromCache != null)
			{
				string mode = arguments.Mode;
				// Responses in the edit_form and view_form modes are marked no-cache; any other
				// mode is cached privately by the browser.
				if (mode == "edit_form" || mode == "view_form")
				{
					Response.Cache.SetCacheability(HttpCacheability.NoCache);
				}
				else
				{
					Response.Cache.SetCacheability(HttpCacheability.Private);
					// 365 * 24 * 60 * 60 = 31,536,000 seconds, so the browser may keep the render
					// for one year.
					Response.Cache.AppendCacheExtension(String.Format(CultureInfo.InvariantCulture, "max-age={0}", 365 * 24 * 60 * 60));
				}
				return viewFromCache;
			}
			return new HttpNotFoundResult();
		}

		/// <summary>
		/// Lets markup inside the posted AML strings reach the action without ASP.NET request
		/// validation rejecting the request.
		/// </summary>
		[ValidateInput(false)]
		[HttpPost]
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
		public ActionResult PostForm(FormPostModel arguments)
		{
			if (arguments == null)
			{
				throw new ArgumentNullException("arguments");
			}
			JSInfo jsInfo = SerializeUtils.GetItemFromAml<JSInfo>(arguments.JSInfo);
			// An empty ItemTypeInfo becomes a placeholder ItemType flagged IsNull, and every other
			// AML argument is parsed unconditionally. Each AllLanguages relationship item must be
			// a Language, or the cast throws InvalidCastException.
			FormRenderModel model = new FormRenderModel
				{
					FormInfo = SerializeUtils.GetItemFromAml<Form>(arguments.FormInfo),
					AllLanguages = SerializeUtils.GetItemFromAml<Item>(arguments.AllLanguages).Relationships.Items.Select(item => (Language)item).ToList(),
					ItemTypeInfo = !string.IsNullOrEmpty(arguments.ItemTypeInfo) ? SerializeUtils.GetItemFromAml<ItemType>(arguments.ItemTypeInfo) : new ItemType() { IsNull = true },
					ListInfo = SerializeUtils.GetItemFromAml<Item>(arguments.ListInfo).Relationships.Items.ToList(),
					FilterListInfo = SerializeUtils.GetItemFromAml<Item>(arguments.FilterListInfo).Relationships.Items.ToList(),
					ForeignInfo = JsonDictionary<Property>.ParseDictionary(arguments.ForeignInfo),
					ResourceInfo = JsonDictionary<string>.ParseDictionary(arguments.ResourceInfo),
					JSInfo = jsInfo
				};
			// View only creates the result; the Razor view is rendered later, when GetForm returns
			// it from the cache.
			ViewResult viewResult = View("FormInstance", model);
			string key = GetCacheKey(jsInfo);
			AddViewToCache(key, viewResult);
			// The form markup is not in this response; the client fetches it with a GET to
			// GetForm.
			return Json("ok");
		}

		[ValidateInput(false)]
		public ActionResult PostField(FieldPostModel arguments)
		{
			if (arguments == null)
			{
				throw new ArgumentNullException("arguments");
			}
			JSInfo jsInfo = SerializeUtils.GetItemFromAml<JSInfo>(arguments.JSInfo);
			Models.AML.ItemTypes.Field fieldInfo = SerializeUtils.GetItemFromAml<Models.AML.ItemTypes.Field>(arguments.FieldInfo);
			// PropInfo and ItemTypeInfo are optional; when empty, placeholders flagged IsNull
			// stand in.
			Property props = !string.IsNullOrEmpty(arguments.PropInfo) ? SerializeUtils.GetItemFromAml<Property>(arguments.PropInfo) : new Property { IsNull = true };
			string mode = jsInfo.Mode;
			ItemType itemType = !string.IsNullOrEmpty(arguments.ItemTypeInfo) ? SerializeUtils.GetItemFromAml<ItemType>(arguments.ItemTypeInfo) : new ItemType { IsNull = true };
			var fieldCommonInfo = new FieldToDrawCommonInfo
				{
					AllLanguages = SerializeUtils.GetItemFromAml<Item>(arguments.AllLanguages).Relationships.Items.Select(item => (Language)item).ToList(),
					ForeignInfo = JsonDictionary<Property>.ParseDictionary(arguments.ForeignInfo),
					JSInfo = jsInfo,
					FilterListInfo = SerializeUtils.GetItemFromAml<Item>(arguments.FilterListInfo).Relationships.Items.ToList(),
					ListInfo = SerializeUtils.GetItemFromAml<Item>(arguments.ListInfo).Relationships.Items.ToList(),
					ResourceInfo = JsonDictionary<string>.ParseDictionary(arguments.ResourceInfo)
				};
			// The two zero arguments are passed as given, and this partial is rendered directly
			// without using the cache.
			var field = new Models.Helpers.FieldToDraw(fieldInfo.FieldType, 0, 0, fieldInfo, itemType, props, mode, fieldCommonInfo);
			return View("Partial/FieldMain", field);
		}


		private static string GetCacheKey(JSInfo arguments)
		{
			if (arguments == null)
			{
				throw new ArgumentNullException("arguments");
			}
			// Joins seven fields with semicolons. For example, F1, edit_form, T1, en, DB, d1 and
			// d2 give "F1;edit_form;T1;en;DB;d1;d2"; null fields become empty strings.
			return string.Format(CultureInfo.InvariantCulture, "{0};{1};{2};{3};{4};{5};{6}",
																arguments.FormId, arguments.Mode, arguments.ItemTypeId,
																arguments.LanguageCode, arguments.DataBase, arguments.FormLastModifiedDate,
																arguments.ItemTypeLastModifiedDate);
		}

		[ValidateInput(false)]
		[HttpPost]
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1720:IdentifiersShouldNotContainTypeNames", MessageId = "string")]
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly")]
		public ActionResult PostPdfFromBase64(string base64String, string cacheKey)
		{
			// The PDF text rides in the ViewBag of an otherwise empty ViewResult so that it fits
			// the view cache. Returning null sends an empty response.
			var viewResult = new ViewResult();
			viewResult.ViewBag.Base64String = base64String;
			AddViewToCache(cacheKey, viewResult);
			return null;
		}

		[HttpGet]
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly")]
		public ActionResult GetPdfFromBase64(string cacheKey, string outputFileName)
		{
			ViewResult viewResult = GetViewFromCache(cacheKey);
			if (viewResult != null)
			{
				string data = viewResult.ViewBag.Base64String;
				if(!string.IsNullOrEmpty(data))
				{
					Response.Cache.SetCacheability(HttpCacheability.NoCache);
					// Strips a data URI prefix and turns spaces back into '+', because form URL
					// decoding turns an unencoded '+' into a space. Text that is still not valid
					// Base64 throws FormatException.
					data = data.Replace("data:application/pdf;base64,", "");
					data = data.Replace(' ', '+');
					byte[] bytes = Convert.FromBase64String(data);
					// outputFileName becomes the file name offered for download.
					return File(bytes, "application/pdf", outputFileName);					
				}
			}
			return new HttpNotFoundResult();
		}

	}
}
