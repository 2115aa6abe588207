/*
 * Builds and caches each web session's localisation settings (locale, language, language suffix,
 * time zone) and wraps the ASP.NET request, application and session objects. Init reads the locale
 * and time-zone headers through an InitHelperAbstract, picks the first requested culture that
 * matches a cached locale or language, and stores the resulting I18nSessionContext in both the
 * request Items and the session. Current then reads it back, preferring the per-request copy.
 * DataTypesConverter maps data-type names to enum values and back, and PropertyTranslationsList
 * builds one translation descriptor per cached language for a multilingual property.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.Web;
using System.Web.SessionState;
using System.Xml.Linq;
using Aras.I18NUtils;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	#region I18nSessionContext class

	/// <summary>
	/// Serializable because SetCurrent stores an instance in session state as well as in the
	/// per-request Items. Fields are fixed by the constructor chain; only the corporate-to-local
	/// offset is filled in later, on first use.
	/// </summary>
	[Serializable()]
	internal class I18nSessionContext
	{
		private readonly string _fLocale;
		private readonly string _fLanguageCode;
		private readonly string _fLanguageSuffix;
		private readonly string _fDefaultLanguageCode;
		private readonly string _fDefaultLanguageSuffix;
		internal const string CorporateTimeZone = "CorporateTimeZone";
		internal const string UndefinedTimezoneName = "UNDEFINED_TIMEZONE_NAME";
		/// <summary>
		/// Holds the raw locale string the context was built for, so InitializationRequired can
		/// tell when a later request asks for a different locale.
		/// </summary>
		private readonly string _localeFromRequest; // value from Header "HTTP_LOCALE"
		/// <summary>
		/// Holds the validated client time-zone name, or the UNDEFINED_TIMEZONE_NAME sentinel when
		/// the request carried none or an unknown one.
		/// </summary>
		private readonly string _fTimeZoneFromClientRequest = "UNDEFINED_TIMEZONE_NAME";
		/// <summary>
		/// -1 means not yet computed; GetCorporateToLocalOffset fills it on its first call.
		/// </summary>
		private int _fCorporateToLocalOffset = -1;
		/// <summary>
		/// Used as the key in both the request Items and the session, so Current and SetCurrent
		/// must agree on it.
		/// </summary>
		private const string I18NSessionContextKey = "I18nSessionContext$key";
		//Returns locale code, for example: ru-RU or fi
		public string GetLocale()
		{
			return _fLocale;
		}

		public string GetLanguageCode()
		{
			return _fLanguageCode;
		}

		public string GetLanguageSuffix()
		{
			return _fLanguageSuffix;
		}

		//Returns Default language code. ISO 639 (two letters)
		public string GetDefaultLanguageCode()
		{
			return _fDefaultLanguageCode;
		}
		public string GetDefaultLanguageSuffix()
		{
			return _fDefaultLanguageSuffix;
		}

		/// <summary>
		/// The corporate time zone, when configured and valid, takes precedence over the client's
		/// time zone.
		/// </summary>
		public string GetTimeZone(CallContext cco)
		{
			return GetTimeZone(cco.Cache);
		}

		internal string GetTimeZone(ICache cache)
		{
			// GetCorporateTimeZone returns the client time zone only when the corporate variable
			// is undefined or invalid, so the result is the sentinel only when both are unknown.
			string result = GetCorporateTimeZone(cache, _fTimeZoneFromClientRequest);
			// Callers see null, not the sentinel string, when no time zone is known.
			if (Operators.CompareString(result, UndefinedTimezoneName, false) == 0)
			{
				result = null;
			}
			return result;
		}

		/// <summary>
		/// Returns defaultValue when the CorporateTimeZone variable is missing or not a recognised
		/// zone.
		/// </summary>
		internal static string GetCorporateTimeZone(ICache cache, string defaultValue)
		{
			var result = GetfTimeZoneFromCorporateTimeZoneVar(cache);
			if (string.Equals(result, UndefinedTimezoneName, StringComparison.Ordinal))
			{
				result = defaultValue;
			}
			return result;
		}

		public int GetCorporateToLocalOffset(CallContext cco)
		{
			// The offset is computed once per instance, at the UTC time of its first call; since
			// the instance is kept in the session, later calls reuse that value.
			if (_fCorporateToLocalOffset == -1)
			{
				var corporateTimeZoneName = GetfTimeZoneFromCorporateTimeZoneVar(cco.Cache);
				// An offset is computed only when both the corporate and client zones are known;
				// otherwise 0 is used.
				if (Operators.CompareString(corporateTimeZoneName, UndefinedTimezoneName, false) != 0 && Operators.CompareString(_fTimeZoneFromClientRequest, UndefinedTimezoneName, false) != 0)
				{
					_fCorporateToLocalOffset = DateTimeConverter.OffsetBetweenTimeZones(corporateTimeZoneName, _fTimeZoneFromClientRequest, DateTime.UtcNow);
				}
				else
				{
					_fCorporateToLocalOffset = 0;
				}
			}
			return _fCorporateToLocalOffset;
		}

		/// <summary>
		/// Base constructor: the locale comes from the DefaultLocale variable, and the language
		/// comes from the cached language list.
		/// </summary>
		private I18nSessionContext(CallContext cco)
		{
			_fLocale = cco.Utilities.GetVarValue("DefaultLocale", CultureInfo.InvariantCulture.Name);
			_fDefaultLanguageSuffix = "";
			_fDefaultLanguageCode = "en";
			// Starts from "en" with an empty suffix and takes the language flagged IsDefault; if
			// several are flagged, the last one in the list wins.
			foreach (LanguagesList.LanguageInfo lang in cco.Cache.GetLanguagesListFromCache())
			{
				if (lang.IsDefault)
				{
					_fDefaultLanguageSuffix = lang.Suffix;
					_fDefaultLanguageCode = lang.Code;
				}
			}

			// With no match from the request, the session language is the default language.
			_fLanguageCode = _fDefaultLanguageCode;
			_fLanguageSuffix = _fDefaultLanguageSuffix;
			// Set to the configured locale here; the longer constructors overwrite it with the
			// request value.
			_localeFromRequest = _fLocale;
		}

		/// <summary>
		/// Normalises the CorporateTimeZone variable so callers only need to compare against the
		/// sentinel: a missing value or a name DateTimeConverter does not know both become
		/// UNDEFINED_TIMEZONE_NAME.
		/// </summary>
		private static string GetfTimeZoneFromCorporateTimeZoneVar(ICache cache)
		{
			var result = Utilities.GetVarValue(cache, CorporateTimeZone, UndefinedTimezoneName);

			if (Operators.CompareString(result, UndefinedTimezoneName, false) == 0 || !DateTimeConverter.HasTimeZone(result))
			{
				result = UndefinedTimezoneName;
			}

			return result;
		}

		/// <summary>
		/// Keeps the default locale and language from the base constructor and records only what
		/// the request asked for, so InitializationRequired can compare later requests against it.
		/// </summary>
		private I18nSessionContext(CallContext cco, string localeFromRequest, string clientTimeZoneName): this(cco)
		{
			_fTimeZoneFromClientRequest = clientTimeZoneName;
			_localeFromRequest = localeFromRequest;
		}

		/// <summary>
		/// Used when Init found a matching locale or language; it overrides the defaults with the
		/// database locale code, language code and suffix.
		/// </summary>
		private I18nSessionContext(CallContext cco, string innLocaleCode, string innLanguageCode, string innLanguageSuffix, string localeFromRequest, string clientTimeZoneName): this(cco, localeFromRequest, clientTimeZoneName)
		{
			_fLocale = innLocaleCode;
			_fLanguageCode = innLanguageCode;
			_fLanguageSuffix = innLanguageSuffix;
		}

		/// <summary>
		/// Returns null outside an HTTP request or when no context has been stored yet.
		/// </summary>
		public static I18nSessionContext Current
		{
			get
			{
				var httpContext = HttpContext.Current;
				if (httpContext == null)
				{
					return null;
				}

				// The request Items are checked first; a session hit is copied into Items so later
				// reads in the same request skip the session lookup.
				var context = httpContext.Items[I18NSessionContextKey];
				if (context == null)
				{
					context = httpContext.Session[I18NSessionContextKey];
					if (context != null)
					{
						httpContext.Items[I18NSessionContextKey] = context;
					}
				}
				return (I18nSessionContext) context;
			}
		}

		/// <summary>
		/// Rebuilding is needed when there is no stored context, or when the time zone or the raw
		/// locale string differs from what the stored context was built for.
		/// </summary>
		private static bool InitializationRequired(CallContext cco, string localeFromRequest, string timeZoneNameFromRequest)
		{
			var sessionInfo = Current;
			if (sessionInfo == null)
			{
				return true;
			}
			// The stored side of the time-zone check is GetTimeZone's result, which applies the
			// corporate override and turns the sentinel into null.
			if (Operators.CompareString(sessionInfo.GetTimeZone(cco.Cache), timeZoneNameFromRequest, false) != 0 || Operators.CompareString(sessionInfo._localeFromRequest, localeFromRequest, false) != 0)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Writes to both stores so that Current finds the context in this request and, through the
		/// session, in later ones.
		/// </summary>
		private static void SetCurrent(I18nSessionContext context)
		{
			InnovatorServerContext.Current.CCO.Context.Items[I18NSessionContextKey] = context;
			InnovatorServerContext.Current.CCO.SessionII[I18NSessionContextKey] = context;
		}

		/// <summary>
		/// Passes the cached locale and language lists and a helper that reads the request headers.
		/// </summary>
		internal static void Init(CallContext cco)
		{
			InitHelper  helper = new InitHelper(cco);

			Init(cco, cco.Cache.GetLocalesListFromCache(), cco.Cache.GetLanguagesListFromCache(),helper);
		}

        /// <summary>
        /// The lists and the helper are parameters, so other callers can supply their own in place
        /// of the cache and the HTTP headers.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
		internal static void Init(CallContext cco, IEnumerable<LocalesList.LocaleInfo> locList, IEnumerable<LanguagesList.LanguageInfo> langList, InitHelperAbstract initHelper)
		{
			// IsInitializationRequired must run first because InitHelper fills LocaleFromRequest
			// and TimeZoneFromRequestName in that call; the loop below reads both.
			if (!initHelper.IsInitializationRequired())
			{
				return;
			}

			I18nSessionContext ctx = null;

			// The combined locale string is comma-separated in preference order, and the loop
			// stops at the first entry that resolves to a language.
			string[] currentLocaleList = initHelper.LocaleFromRequest.Split(',');
			string localeCode;
			string parsedLocale;
			
			foreach (var concreteLocCode in currentLocaleList)
			{
				localeCode = concreteLocCode;
				CultureInfo concreteLocale = null;

				
			    // Drops a quality suffix, for example "fi;q=0.8" becomes "fi".
			    if (localeCode.Contains(";"))
			    {
			        localeCode = localeCode.Remove(localeCode.IndexOf(";", StringComparison.Ordinal));
			    }
			    parsedLocale = localeCode;
				try
				{
					// CreateSpecificCulture turns a neutral name into a specific culture, for
					// example "fi" becomes "fi-FI", so both spellings can be matched against the
					// locale list.
					concreteLocale = CultureInfo.CreateSpecificCulture(localeCode);
					parsedLocale = concreteLocale.Name;
				}
				catch (ArgumentException)
				{
					// Entries that are not a known culture are skipped.
					concreteLocale = null;
				}
				
				if (concreteLocale != null)
				{
					// Matches the raw or the parsed code, ignoring case; SingleOrDefault throws if
					// more than one locale matches.
					LocalesList.LocaleInfo localeInfo = (from locInfo in locList where string.Equals(locInfo.Code, localeCode, StringComparison.OrdinalIgnoreCase) || string.Equals(locInfo.Code, parsedLocale, StringComparison.OrdinalIgnoreCase) select locInfo).SingleOrDefault();
				    LanguagesList.LanguageInfo langInfo = null;
                    if(localeInfo != null)
                        langInfo = (from langInfo1 in langList where Operators.CompareString(langInfo1.Id, localeInfo.Language, false) == 0 select langInfo1).SingleOrDefault();
					// Falls back to the first two characters as a language code, for example
					// "ru-RU" with no locale entry looks up a language whose Code is "ru".
					if (langInfo == null && localeCode.Length >= 2)
					{
						string langCode = localeCode.Substring(0, 2);
						langInfo = (from langInfo1 in langList where Operators.CompareString(langInfo1.Code, langCode, false) == 0 select langInfo1).SingleOrDefault();
					}
					if (langInfo != null)
					{
						// A null language suffix is stored as an empty string so that suffix
						// concatenation elsewhere does not meet null.
						ctx = initHelper.CreateContext(cco, parsedLocale,langInfo.Code, (langInfo.Suffix ?? ""), initHelper.LocaleFromRequest, initHelper.TimeZoneFromRequestName);
						break;
					}
			    }
			}

			// When no entry matched, the context keeps the configured defaults but still records
			// the request's locale and time zone.
			if (ctx == null)
			{
				ctx = initHelper.CreateContext(cco, initHelper.LocaleFromRequest, initHelper.TimeZoneFromRequestName);
			}

			if (ctx != null)
			{
				SetCurrent(ctx);
			}

		}

		/// <summary>
		/// Reads the HTTP_TIMEZONE_NAME header and returns the sentinel when it is missing or not a
		/// zone DateTimeConverter knows.
		/// </summary>
		private static string GetTimeZoneFromRequestName(CallContext cco)
		{
			string value = cco.ContextII.ServerVariables["HTTP_TIMEZONE_NAME"];
			string clientTimeZoneName = value;
			if (clientTimeZoneName == null || !DateTimeConverter.HasTimeZone(clientTimeZoneName))
			{
				clientTimeZoneName = UndefinedTimezoneName;
			}

			return clientTimeZoneName;
		}

		/// <summary>
		/// Combines the explicit HTTP_LOCALE header with the browser's Accept-Language list, with
		/// the explicit header first.
		/// </summary>
		private static string GetLocaleFromRequest(CallContext cco)
		{
			string requestLocale = cco.ContextII.ServerVariables["HTTP_LOCALE"];

			string acceptLanguage = cco.ContextII.ServerVariables["HTTP_ACCEPT_LANGUAGE"];

			//If this variable is Nothing - make it empty string and continue operation
			if (requestLocale == null)
			{
				requestLocale = "";
			}

			//If this variable is Nothing - make it empty string and continue operation
			if (acceptLanguage == null)
			{
				acceptLanguage = "";
			}

			// For example LOCALE "de-DE" and Accept-Language "en-US,en;q=0.8" give
			// "de-DE,en-US,en;q=0.8", so Init tries de-DE first.
			if (acceptLanguage.Length > 0)
			{
				requestLocale = requestLocale + Conversions.ToString((string.IsNullOrEmpty(requestLocale) ? "" : ",")) + acceptLanguage;
			}

			return requestLocale;
		}
		/// <summary>
		/// Appends an i18nsessioncontext node whose properties carry the session's localisation
		/// values; time_zone is null when neither zone is known.
		/// </summary>
		internal void GetPublicPropsAsXmlDoc(CallContext cco, System.Xml.XmlNode result)
		{
			System.Xml.XmlElement nd = XML.AppendNewNode(result, "i18nsessioncontext");
			XML.SetItemProperty(nd, "corporate_to_local_offset", GetCorporateToLocalOffset(cco).ToString(CultureInfo.InvariantCulture.NumberFormat));
			XML.SetItemProperty(nd, "default_language_suffix", GetDefaultLanguageSuffix());
			XML.SetItemProperty(nd, "locale", GetLocale());
			XML.SetItemProperty(nd, "language_code", GetLanguageCode());
			XML.SetItemProperty(nd, "default_language_code", GetDefaultLanguageCode());
			XML.SetItemProperty(nd, "time_zone", GetTimeZone(cco.Cache));
			XML.SetItemProperty(nd, "language_suffix", GetLanguageSuffix());
		}

		#region Nested type: InitHelper

		/// <summary>
		/// Lets Init run against something other than the live request. LocaleFromRequest and
		/// TimeZoneFromRequestName must be filled before Init reads them, which InitHelper does in
		/// IsInitializationRequired.
		/// </summary>
		internal abstract class InitHelperAbstract
		{
			public string LocaleFromRequest;
			public string TimeZoneFromRequestName;
			public CallContext Cco;
			public abstract bool IsInitializationRequired();
			public abstract I18nSessionContext CreateContext(CallContext callContext, string dbLocaleCode, string dbLanguageCode, string dbLanguageSuffix, string locale, string timeZone);
			public abstract I18nSessionContext CreateContext(CallContext callContext, string locale, string timeZone);
		}

		/// <summary>
		/// The implementation used by Init(cco): it reads the live request headers and builds real
		/// contexts with the Cco it was given.
		/// </summary>
		internal class InitHelper : InitHelperAbstract
		{
			public InitHelper(CallContext cco)
			{
				Cco = cco;
			}

			public override bool IsInitializationRequired()
			{
				// This method has a side effect: it fills the request fields that Init and
				// CreateContext rely on.
				LocaleFromRequest = GetLocaleFromRequest(Cco);
				TimeZoneFromRequestName = GetTimeZoneFromRequestName(Cco);
				return InitializationRequired(Cco, LocaleFromRequest, TimeZoneFromRequestName);
			}
			/// <summary>
			/// The locale argument is the raw request string and is stored for the next
			/// InitializationRequired check; dbLocaleCode becomes the session locale.
			/// </summary>
			public override I18nSessionContext CreateContext(CallContext callContext, string dbLocaleCode, string dbLanguageCode, string dbLanguageSuffix, string locale, string timeZone)
			{
				return new I18nSessionContext(Cco, dbLocaleCode, dbLanguageCode, dbLanguageSuffix, locale, timeZone);
			}
			public override I18nSessionContext CreateContext(CallContext callContext, string locale, string timeZone)
			{
				return new I18nSessionContext(Cco, locale, timeZone);
			}
		}

		#endregion
	}

	#endregion

	/// <summary>
	/// The private constructor means the class is used only through its static members.
	/// </summary>
	internal class DataTypesConverter
	{

		private DataTypesConverter()
		{
		}

		/// <summary>
		/// Matching is exact and case-sensitive, so "Boolean" yields undefined, as do null and
		/// empty input.
		/// </summary>
		internal static InnovatorDataType StringToInnDataTypes(string str)
		{
			if (string.IsNullOrEmpty(str))
			{
				return InnovatorDataType.undefined;
			}
			InnovatorDataType result = InnovatorDataType.undefined;
			if (string.Equals(str, "boolean", StringComparison.Ordinal))
			{
				result = InnovatorDataType.boolean_;
			}
			else if (string.Equals(str, "color", StringComparison.Ordinal))
			{
				result = InnovatorDataType.color_;
			}
			else if (string.Equals(str, "color list", StringComparison.Ordinal))
			{
				result = InnovatorDataType.color_list_;
			}
			else if (string.Equals(str, "date", StringComparison.Ordinal))
			{
				result = InnovatorDataType.date_;
			}
			else if (string.Equals(str, "decimal", StringComparison.Ordinal))
			{
				result = InnovatorDataType.decimal_;
			}
			else if (string.Equals(str, "federated", StringComparison.Ordinal))
			{
				result = InnovatorDataType.federated_;
			}
			else if (string.Equals(str, "filter list", StringComparison.Ordinal))
			{
				result = InnovatorDataType.filter_list_;
			}
			else if (string.Equals(str, "float", StringComparison.Ordinal))
			{
				result = InnovatorDataType.float_;
			}
			else if (string.Equals(str, "foreign", StringComparison.Ordinal))
			{
				result = InnovatorDataType.foreign_;
			}
			else if (string.Equals(str, "formatted text", StringComparison.Ordinal))
			{
				result = InnovatorDataType.formatted_text_;
			}
			else if (string.Equals(str, "image", StringComparison.Ordinal))
			{
				result = InnovatorDataType.image_;
			}
			else if (string.Equals(str, "integer", StringComparison.Ordinal))
			{
				result = InnovatorDataType.integer_;
			}
			else if (string.Equals(str, "item", StringComparison.Ordinal))
			{
				result = InnovatorDataType.item_;
			}
			else if (string.Equals(str, "list", StringComparison.Ordinal))
			{
				result = InnovatorDataType.list_;
			}
			else if (string.Equals(str, "mv_list", StringComparison.Ordinal))
			{
				result = InnovatorDataType.mv_list_;
			}
			else if (string.Equals(str, "md5", StringComparison.Ordinal))
			{
				result = InnovatorDataType.md5_;
			}
			else if (string.Equals(str, "ml_string", StringComparison.Ordinal))
			{
				result = InnovatorDataType.ml_string_;
			}
			else if (string.Equals(str, "sequence", StringComparison.Ordinal))
			{
				result = InnovatorDataType.sequence_;
			}
			else if (string.Equals(str, "string", StringComparison.Ordinal))
			{
				result = InnovatorDataType.string_;
			}
			else if (string.Equals(str, "text", StringComparison.Ordinal))
			{
				result = InnovatorDataType.text_;
			}
			else
			{
				result = InnovatorDataType.undefined;
			}
			return result;
		}

		/// <summary>
		/// The inverse of StringToInnDataTypes for the same twenty names; undefined or any other
		/// value yields null.
		/// </summary>
		internal static string InnDataTypesToString(InnovatorDataType dataType)
		{
			string result = null;
			if (dataType == InnovatorDataType.boolean_)
			{
				result = "boolean";
			}
			else if (dataType == InnovatorDataType.color_)
			{
				result = "color";
			}
			else if (dataType == InnovatorDataType.color_list_)
			{
				result = "color list";
			}
			else if (dataType == InnovatorDataType.date_)
			{
				result = "date";
			}
			else if (dataType == InnovatorDataType.decimal_)
			{
				result = "decimal";
			}
			else if (dataType == InnovatorDataType.federated_)
			{
				result = "federated";
			}
			else if (dataType == InnovatorDataType.filter_list_)
			{
				result = "filter list";
			}
			else if (dataType == InnovatorDataType.float_)
			{
				result = "float";
			}
			else if (dataType == InnovatorDataType.foreign_)
			{
				result = "foreign";
			}
			else if (dataType == InnovatorDataType.formatted_text_)
			{
				result = "formatted text";
			}
			else if (dataType == InnovatorDataType.image_)
			{
				result = "image";
			}
			else if (dataType == InnovatorDataType.integer_)
			{
				result = "integer";
			}
			else if (dataType == InnovatorDataType.item_)
			{
				result = "item";
			}
			else if (dataType == InnovatorDataType.list_)
			{
				result = "list";
			}
			else if (dataType == InnovatorDataType.mv_list_)
			{
				result = "mv_list";
			}
			else if (dataType == InnovatorDataType.md5_)
			{
				result = "md5";
			}
			else if (dataType == InnovatorDataType.ml_string_)
			{
				result = "ml_string";
			}
			else if (dataType == InnovatorDataType.sequence_)
			{
				result = "sequence";
			}
			else if (dataType == InnovatorDataType.string_)
			{
				result = "string";
			}
			else if (dataType == InnovatorDataType.text_)
			{
				result = "text";
			}
			else
			{
				result = null;
			}
			return result;
		}

	}
	/// <summary>
	/// Holds a fixed array of translation descriptors in the same order as the language list it was
	/// built from.
	/// </summary>
	[Serializable]
	internal class PropertyTranslationsList : IEnumerable<PropertyTranslationsList.TranslationInfo>
	{
		/// <summary>
		/// Starts empty so the parameterless constructor yields a list with Count 0.
		/// </summary>
		private readonly TranslationInfo[] _list = new TranslationInfo[0];

		/// <summary>
		/// defVals, when not null, must have at least as many entries as the language list, because
		/// it is indexed in parallel with it.
		/// </summary>
		private PropertyTranslationsList(LanguagesList list, string propName, string itemTypeId, string[] defVals, bool setDefaultValues)
		{

			_list = new TranslationInfo[list.Length];

			int top = checked(list.Length - 1);

			for (int index = 0; index <= top; index = checked(index + 1))
			{
				string defValue = null;

				if (defVals == null)
				{
					defValue = null;
				}
				else
				{
					defValue = defVals[index];

				}
				_list[index] = new TranslationInfo(list[index], propName, itemTypeId, defValue, setDefaultValues);
			}
		}

		private PropertyTranslationsList()
		{
		}

		/// <summary>
		/// One translation per language of the cache. With setDefaultValues, each takes the
		/// default value of its language from the ml_string property row (default_value plus the
		/// language suffix), when the property exists.
		/// </summary>
		internal static PropertyTranslationsList Create(string mlPropName, string sourceItemTypeId, bool setDefaultValues)
		{
			CallContext cco = InnovatorServerContext.Current.CCO;
			LanguagesList languages = cco.Cache.GetLanguagesListFromCache();
			string[] defaultValues = null;
			// The query runs only when defaults are wanted and at least one language exists.
			if (setDefaultValues && languages.Length > 0)
			{
				IInnovatorDatabase connection = cco.DB.InnDatabase;
				var columns = new string[languages.Length];
				for (int i = 0; i < languages.Length; i++)
				{
					// One column per language, for example suffixes "_fr" and "_de" give
					// default_value_fr and default_value_de.
					columns[i] = "default_value" + languages[i].Suffix;
				}
				var parameters = new InnovatorDBCommandParameterCollection();
				parameters.Add("@source_id", InnovatorDataType.item_, sourceItemTypeId);
				parameters.Add("@name", InnovatorDataType.string_, mlPropName);
				// Only the column names are built from strings; the item type id and property name
				// are passed as parameters.
				IInnovatorDataSet rs = connection.ExecuteSelectCommand(
					"SELECT " + string.Join(", ", columns) + " FROM " + connection.GetTableName("PROPERTY") + " WHERE source_id = @source_id AND name = @name",
					parameters);
				// Only the first row is read; when no property row exists, defaultValues stays
				// null and every translation gets a null default.
				if (!rs.Eof)
				{
					defaultValues = new string[languages.Length];
					for (int i = 0; i < languages.Length; i++)
					{
						defaultValues[i] = Conversions.ToString(rs[columns[i], null]);
					}
				}
			}
			return new PropertyTranslationsList(languages, mlPropName, sourceItemTypeId, defaultValues, setDefaultValues);
		}

		internal TranslationInfo this[int index]
		{
			get
			{
				return _list[index];
			}
		}

		internal int Count
		{
			get
			{
				return _list.Length;
			}
		}

		#region PropertyTranslationsListEnumerator class

		/// <summary>
		/// Walks the shared array from position -1; MoveNext must be called before Current is read.
		/// </summary>
		private sealed class PropertyTranslationsListEnumerator : IEnumerator<TranslationInfo>
		{
			private TranslationInfo[] _translations;
			private int _position = -1;

			public PropertyTranslationsListEnumerator(TranslationInfo[] translations)
			{
				_translations = translations;
			}

			public TranslationInfo Current
			{
				get
				{
					TranslationInfo result;
					// Any position outside the array, either before the first MoveNext or after
					// the last one, surfaces as InvalidOperationException, as IEnumerator
					// requires.
					try
					{
						result = _translations[_position];
					}
					catch (IndexOutOfRangeException)
					{
						throw new InvalidOperationException();
					}
					return result;
				}
			}

			public object Current1
			{
				get
				{
					return Current;
				}
			}

			object System.Collections.IEnumerator.Current
			{
				get
				{
					return Current1;
				}
			}

			public bool MoveNext()
			{
				_position = checked(_position + 1);
				return _position < _translations.Length;
			}

			public void Reset()
			{
				_position = -1;
			}

			private bool _disposedValue = false;

			/// <summary>
			/// Drops the array reference once; later Dispose calls do nothing.
			/// </summary>
			private void Dispose(bool disposing)
			{

				if (!_disposedValue)
				{
					_translations = null;

				}
				_disposedValue = true;
			}

			public void Dispose()
			{
				Dispose(true);
				GC.SuppressFinalize(this);
			}
		}

		#endregion

		#region TranslationInfo class

		/// <summary>
		/// Describes one language's column of a multilingual property: the property name with the
		/// language suffix, plus an XPath to its language-tagged element.
		/// </summary>
		[Serializable]
		internal class TranslationInfo
		{
			private readonly string _type;
			private readonly string _name;
			private readonly string _xpath;

			private readonly string _mlPropName;

			private readonly InnovatorDataType _dataType;
			private readonly bool _isTranslation;
			private readonly string _sourceId;

			//lang properties
			private readonly string _langId;
			private readonly string _langName;
			private readonly string _langCode;
			private readonly string _langSuffix;
			private readonly string _langCollation;
			private readonly bool _langIsDefault;
			private string _defaultValue;

			internal TranslationInfo(LanguagesList.LanguageInfo lang, string propName, string itemTypeId, string defValue, bool flag)
			{
				_type = "Property";

				// For example property "label" with suffix "_fr" gives "label_fr".
				_name = string.Format(CultureInfo.InvariantCulture, "{0}{1}", propName, lang.Suffix);

				// Selects a child element named after the property, in the i18n namespace, whose
				// xml:lang attribute equals this language's code.
				_xpath = string.Format(CultureInfo.InvariantCulture, "*[local-name()='{0}' and namespace-uri()='{1}'][@*[local-name()='lang' and namespace-uri()='{2}' and string(.)='{3}']]", propName, "http://www.aras.com/I18N", "http://www.w3.org/XML/1998/namespace", lang.Code);

				_mlPropName = propName;

				// Every translation is typed as string and flagged as a translation, whatever the
				// language.
				_dataType = InnovatorDataType.string_;

				_isTranslation = true;
				_sourceId = itemTypeId;

				_langId = lang.Id;
				_langCode = lang.Code;
				_langName = lang.Name;
				_langSuffix = lang.Suffix;
				_langCollation = lang.Collation;

				// The default stays null unless defaults were requested and a value was supplied;
				// the setter can change it later.
				if (flag && defValue != null)
				{
					_defaultValue = defValue;
				}

				_langIsDefault = lang.IsDefault;
			}

			internal string Type
			{
				get
				{
					return _type;
				}
			}

			internal string Name
			{
				get
				{
					return _name;
				}
			}

			internal string Xpath
			{
				get
				{
					return _xpath;
				}
			}

			internal string Ml_prop_name
			{
				get
				{
					return _mlPropName;
				}
			}

			internal InnovatorDataType Data_type
			{
				get
				{
					return _dataType;
				}
			}

			internal bool Is_translation
			{
				get
				{
					return _isTranslation;
				}
			}

			internal string Source_id
			{
				get
				{
					return _sourceId;
				}
			}

			internal string Lang_id
			{
				get
				{
					return _langId;
				}
			}

			internal string Lang_name
			{
				get
				{
					return _langName;
				}
			}

			internal string Lang_code
			{
				get
				{
					return _langCode;
				}
			}

			internal string Lang_suffix
			{
				get
				{
					return _langSuffix;
				}
			}

			internal string Lang_collation
			{
				get
				{
					return _langCollation;
				}
			}

			internal bool Lang_is_default
			{
				get
				{
					return _langIsDefault;
				}
			}

			internal string Default_value
			{
				get
				{
					return _defaultValue;
				}
				set
				{
					_defaultValue = value;
				}
			}
		}

		#endregion

		public IEnumerator<TranslationInfo> GetEnumerator()
		{
			return new PropertyTranslationsListEnumerator(_list);
		}

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return GetEnumerator1();
		}

		private System.Collections.IEnumerator GetEnumerator1()
		{
			return GetEnumerator();
		}

	}

	/// <summary>
	/// Forwards reads, writes, locking and enumeration to the ASP.NET application state.
	/// </summary>
	internal class InnovatorApplicationState : IInnovatorApplication, System.Collections.IEnumerable
	{

		private readonly HttpApplicationState _application;

		internal InnovatorApplicationState(HttpApplicationState application)
		{
			_application = application;
		}

		/// <summary>
		/// Reads and writes go through Contents; callers wrap related updates in Lock and Unlock.
		/// </summary>
		public object this[string key]
		{
			get
			{
				return _application.Contents[key];
			}
			set
			{
				_application.Contents[key] = value;
			}
		}
		public void Lock()
		{
			_application.Lock();
		}
		public void Unlock()
		{
			_application.UnLock();
		}
		public void Remove(string name)
		{
			_application.Contents.Remove(name);
		}
		internal HttpApplicationState HttpApplication
		{
			get
			{
				return _application;
			}
		}
		/// <summary>
		/// Enumerates the keys of the application state collection.
		/// </summary>
		internal System.Collections.IEnumerator GetEnumeratior()
		{
			return _application.Contents.GetEnumerator();
		}

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return GetEnumeratior();
		}

	}

	/// <summary>
	/// Adapts the ASP.NET request objects to the IInnovatorContext interface; the request-dependent
	/// members return null when no HttpContext was available.
	/// </summary>
	internal class InnovatorContext : IInnovatorContext
	{
		//ASP.NET HttpContext

		private readonly HttpContext _context;

		private readonly InnovatorApplicationState _application;
		private readonly InnovatorSessionState _session;
		private readonly HttpServerUtility _server;
		private readonly HttpRequest _request;
		private readonly HttpResponse _response;

		internal InnovatorContext(HttpContext context)
		{
			_context = context;
			_application = new InnovatorApplicationState(context.Application);
			_session = new InnovatorSessionState(context.Session);

			_server = context.Server;

			_request = context.Request;
			_response = context.Response;
		}

		/// <summary>
		/// Outside a request, application.Context can be null; the request and response then stay
		/// null.
		/// </summary>
		internal InnovatorContext(HttpApplication application)
		{
			_application = new InnovatorApplicationState(application.Application);
			_session = new InnovatorSessionState(application.Session);

			_server = application.Server;
			_context = application.Context;
			if (application.Context != null)
			{
				_request = application.Request;
				_response = application.Response;
			}
		}

		public void WriteTrace(string message)
		{
			_context.Trace.Write(message);
		}
		public void WriteTrace(string message, string category)
		{
			_context.Trace.Write(message, category);
		}

		public IInnovatorApplication Application
		{
			get
			{
				return _application;
			}
		}

		/// <summary>
		/// Null without an HttpContext; I18nSessionContext.Current uses the same per-request
		/// dictionary through HttpContext.Current.
		/// </summary>
		public System.Collections.IDictionary Items
		{
			get
			{
				if (_context == null)
				{
					return null;
				}
				else
				{
					return _context.Items;
				}
			}
		}

		public NameValueCollection ServerVariables
		{
			get
			{
				// Guards both a missing context and a missing request before reading server
				// variables.
				HttpRequest request = (_context != null) ? _context.Request : null;
				if (request == null)
				{
					return null;
				}
				else
				{
					return request.ServerVariables;
				}
			}
		}

		public IInnovatorSession Session
		{
			get
			{
				return _session;
			}
		}

		internal HttpContext HttpContext
		{
			get
			{
				return _context;
			}
		}
		internal HttpApplicationState HttpApplication
		{
			get
			{
				return _application.HttpApplication;
			}
		}
		internal HttpSessionState HttpSession
		{
			get
			{
				return _session.HttpSession;
			}
		}
		internal HttpServerUtility HttpServer
		{
			get
			{
				return _server;
			}
		}
		internal HttpRequest HttpRequest
		{
			get
			{
				return _request;
			}
		}
		internal HttpResponse HttpResponse
		{
			get
			{
				return _response;
			}
		}

		public Uri Url
		{
			get
			{
				if (_context == null)
				{
					return null;
				}

				return _context.Request.Url;
			}
		}

		public string UserHostAddress
		{
			get
			{
				if (_context == null)
				{
					return null;
				}

				return _context.Request.UserHostAddress;
			}
		}

		public string AppRelativeCurrentExecutionFilePath
		{
			get
			{
				if (_context == null)
				{
					return null;
				}

				return _context.Request.AppRelativeCurrentExecutionFilePath;
			}
		}

		/// <summary>
		/// Looks up a value first as the header HTTP_ plus name, then as a query-string parameter
		/// of that name, and URL-decodes it as UTF-8. For example, name "LOCALE" reads HTTP_LOCALE,
		/// then ?LOCALE=.
		/// </summary>
		public string GetContextVariable(string name)
		{
			string value = "";
			if (_context != null && _context.Request != null)
			{
				// First look the variable with prefix
				value = _context.Request.ServerVariables["HTTP_" + name];
				// If there is no variable with "HTTP_" prefix then try to search variable without it
				if (string.IsNullOrEmpty(value))
				{
					value = _context.Request.QueryString[name];
				}
			}
			value = HttpUtility.UrlDecode(value, System.Text.Encoding.UTF8);
			if (_context != null)
			{
				// Traces the variable name with its decoded value in brackets, whenever a context
				// is present.
				_context.Trace.Write(name, "[" + value + "]");
			}
			return value;
		}

	}

}
