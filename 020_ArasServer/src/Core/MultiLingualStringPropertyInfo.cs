/*
 * Handles a multilingual string property whose text is stored in separate per-language columns.
 * PopulateQueryDataInfo selects the current-language column, falling back to the default-language
 * column. It also adds a companion "<alias>$lang_code" column that reports which language the
 * value came from. RowToXmlSetValue reads that column back to set xml:lang on the result element,
 * and PropertyValueToItemObject reads it to store the text under that language in a
 * MultilingualString. Search criteria target the column for the requested or session language
 * through GetPropertyName.
 */
using System;
using System.Xml;
using Aras.VisualBasic.CompilerServices;
using Aras.Server.Core.ObjectModel;
using Aras.Server.Core.ObjectModel.Generic;
using Aras.Server.Core.ObjectModel.InnovatorTypes;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;

namespace Aras.Server.Core
{
	[Serializable]
	internal class MultiLingualStringPropertyInfo : PropertyInfo
	{
		internal MultiLingualStringPropertyInfo(IInnovatorDataSet rs) : base(rs)
		{
		}

		internal override bool CanBeSelectedFromDatabase()
		{
			return false;
		}

		protected internal override bool OnCopy(OnPropertyCopyEventData copyEventData, ref string propertyNewValue)
		{
			return false;
		}

		protected internal override void PopulateQueryDataInfo(string tableName, string columnAlias, QueryDataInfo queryDataInfo, ICache cache, IDatabase db, IErrorLookup errorLookup)
		{
			string realColumnName = I18NHelper.GetRealColumnNm(Name);
			string defaultColumnName = I18NHelper.GetDefaultColumnNm(Name);

			// Selects the real-language column with the default-language column as the fallback,
			// under the property's alias; the CASE below reports the language by the same rule.
			queryDataInfo.SelectList.Add(db.InnDatabase.sqlNull() + "(" + tableName + "." + realColumnName + "," + tableName + "." + defaultColumnName + ") " + columnAlias);

			I18nSessionContext session = I18nSessionContext.Current;
			string crntLanguageCode = session.GetLanguageCode();
			string dfltLanguageCode = session.GetDefaultLanguageCode();

			bool isDfltEqualsCrnt = string.Equals(dfltLanguageCode, crntLanguageCode, StringComparison.Ordinal);

			string redundantSqlExpr = null;

			// When the default and current languages are the same, the value always carries the
			// current code, so no CASE is needed.
			if (isDfltEqualsCrnt)
			{
				redundantSqlExpr = "@$crnt_lс";
			}
			else
			{
				// Example: if the real-language column is NULL for a row, the default-language
				// value is shown, so the default language code is reported for it.
				redundantSqlExpr = "(CASE WHEN " + tableName + "." + realColumnName + " IS NULL THEN @$dflt_lс ELSE @$crnt_lс END)";
			}
			// The "$lang_code" suffix must match the one GetLanguageCode appends when reading the
			// record set back.
			redundantSqlExpr = redundantSqlExpr + " " + columnAlias + "$lang_code";

			queryDataInfo.SelectList.Add(redundantSqlExpr);

			// Both language parameters are shared by every multilingual property in the query, so
			// each is added only if an earlier property has not already added it.
			if (queryDataInfo.DbCommandParameters["@$dflt_lс"] == null)
			{
				queryDataInfo.DbCommandParameters.Add("@$dflt_lс", InnovatorDataType.string_, dfltLanguageCode);
			}
			if (queryDataInfo.DbCommandParameters["@$crnt_lс"] == null)
			{
				queryDataInfo.DbCommandParameters.Add("@$crnt_lс", InnovatorDataType.string_, crntLanguageCode);
			}
		}

		private static string GetLanguageCode(IInnovatorDataSet rs, string columnName)
		{
			return Conversions.ToString(rs[columnName + "$lang_code"]);
		}

		internal override System.Xml.XmlElement XmlElement(System.Xml.XmlElement parentNode, string name, bool doAppendIfNotExists, bool setDefaultLang4MlStringElements)
		{
			System.Xml.XmlElement element = null;

			// For the default-language form, a new element named after the property is created in
			// the i18n namespace with xml:lang set to the default language; otherwise the base
			// class builds it.
			if (setDefaultLang4MlStringElements)
			{
				XmlDocument document = parentNode.OwnerDocument;

				element = document.CreateElement("i18n", this.Name, "http://www.vendor.example/I18N");

				XmlAttribute langAttribute = document.CreateAttribute("xml:lang", "http://www.w3.org/XML/1998/namespace");
				langAttribute.InnerText = I18nSessionContext.Current.GetDefaultLanguageCode();
				element.SetAttributeNode(langAttribute);
			}
			else
			{
				element = base.XmlElement(parentNode, name, doAppendIfNotExists, setDefaultLang4MlStringElements);
			}

			// The element is attached to parentNode only on request; otherwise it is returned
			// detached.
			if (doAppendIfNotExists)
			{
				element = (System.Xml.XmlElement)parentNode.AppendChild(element);
			}

			return element;
		}

		internal override void RowToXmlSetValue(CallContext cco, ItemTypeInfo itemType, System.Xml.XmlElement resultNd, IInnovatorDataSet rs, string columnAlias)
		{
			base.RowToXmlSetValue(cco, itemType, resultNd, rs, columnAlias);

			if (resultNd == null)
			{
				return;
			}

			string langCode = GetLanguageCode(rs, columnAlias);
			// When the companion column yields no code, the element keeps no xml:lang attribute.
			if (langCode != null)
			{
				XmlAttribute langAttribute = resultNd.OwnerDocument.CreateAttribute("xml:lang", "http://www.w3.org/XML/1998/namespace");
				langAttribute.InnerText = langCode;
				resultNd.SetAttributeNode(langAttribute);
			}
		}

		protected override string GetPropertyName(IInnovatorDatabase innovatorDatabase, string tableName, string condition, string languageCode)
		{
			string columnName = base.GetPropertyName(innovatorDatabase, tableName, condition, languageCode);
			// Example: property column "name" with languageCode "de" becomes "name_de"; with no
			// code given, the session's language suffix is appended instead.
			if (!string.IsNullOrEmpty(languageCode))
			{
				columnName = columnName + "_" + languageCode;
			}
			else
			{
				columnName = columnName + I18nSessionContext.Current.GetLanguageSuffix();
			}
			return columnName;
		}

		internal override IPropertyDefinition GetPropertyDefinition(CallContext cco, DataSetReaderOptions options)
		{
			IPropertyDefinition result = null;
			string ProprName = GetPropertyNameForItemObject();
			// Required properties get a non-nullable definition; the others allow null.
			if (this.Is_required)
			{
				result = new PropertyDefinition<MultilingualString>(ProprName, false);
			}
			else
			{
				result = new PropertyDefinition<MultilingualString?>(ProprName, true);
			}

			return result;
		}

		internal override string GetPropertyNameForItemObject()
		{
			string ProprName;
			// A translation property is exposed under Ml_prop_name instead of its own Name.
			if (!this.Is_translation)
			{
				ProprName = this.Name;
			}
			else
			{
				ProprName = this.Ml_prop_name;
			}
			return ProprName;
		}

		internal override void PropertyValueToItemObject(ItemObject itemObj, CallContext cco, DataSetReaderOptions options, GetItemProxy.SelectedColumnInfo columnInfo, InnovatorDataSet rs, ItemTypeInfo itemType, string prop_name)
		{
			object value = rs[this.GetColumnAlias(prop_name), null];
			bool isNullValue = value == null;
			// With SelectIsEmpty, a null column leaves the item object's property untouched.
			if (options.HasFlag(DataSetReaderOptions.SelectIsEmpty) && isNullValue)
			{
				return;
			}

			IProperty ProprertyObj = itemObj.Property(prop_name);
			MultilingualString multilingualStr;
			// Starts from the property's existing MultilingualString, so strings already set for
			// other languages are kept and this row's language is added or replaced.
			if (ProprertyObj.IsUnknown || ProprertyObj.GetValue() == null)
			{
				multilingualStr = default(MultilingualString);
			}
			else
			{
				multilingualStr = (MultilingualString)ProprertyObj.GetValue();
			}

			string languageCode = GetLanguageCode(rs, this.GetColumnAlias(prop_name));

			multilingualStr.SetString(languageCode, Conversions.ToString(value));

			ProprertyObj.SetValue(multilingualStr);
		}
	}
}
