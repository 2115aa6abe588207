/*
 * Handles a property that holds a comma-separated list of values from a list data source. Search
 * conditions become set comparisons: the stored list and the search parameter are both split by
 * GenerateTableOfValues, and counts of distinct values are compared with counts of values that
 * match the other side through LIKE. On read, the value reaches XML or item objects as plain
 * strings. When a sub-select list or expand is requested, it is instead expanded into list-value
 * XML by the cached list's MVList.ConvertToXmlNodes.
 */
using System;
using System.Globalization;
using System.Xml;
using System.Xml.Linq;
using Microsoft.VisualBasic;
using Aras.Server.Core.ObjectModel;
using Aras.Server.Core.ObjectModel.Generic;
using Aras.Server.Core.ObjectModel.InnovatorTypes;
using Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	[Serializable]
	internal class MultiValueListPropertyInfo : PropertyInfo
	{
		/// <summary>
		/// Lazily filled by GetDataSourceItemType and kept for this instance's lifetime.
		/// </summary>
		private ItemTypeInfo _dataSourceItemType;

		internal MultiValueListPropertyInfo(IInnovatorDataSet rs) : base(rs)
		{
		}

		/// <summary>
		/// Maps list conditions to set relations. "like" becomes "&gt;=", meaning the stored list
		/// covers every search value. "in" becomes "&lt;=", meaning every stored value is among the
		/// search values. "not like" keeps its own branch, and anything else goes to the base
		/// mapping.
		/// </summary>
		protected override string GetSignByCondition(string condition)
		{
			string sc = null;
			if (Strings.LCase(condition) == "like")
			{
				sc = ">=";
			}
			else if (Strings.LCase(condition) == "not like")
			{
				sc = "not like";
			}
			else if (Strings.LCase(condition) == "in")
			{
				sc = "<=";
			}
			else
			{
				sc = base.GetSignByCondition(condition);
			}
			return sc;
		}

		protected internal override string ConvertCriteriaToSqlClause(ICache cache, IInnovatorDatabase innovatorDatabase, IUtilities utilities, string tableName, string condition, string value, string languageCode, InnovatorDBCommandParameterCollection dbCmdParams)
		{
			string sqlClause = "";
			string prmName = GetUniqueParamName(innovatorDatabase, tableName, dbCmdParams);

			// Null checks need no list splitting, so "is", "is not", "is null" and "is not null"
			// go to the base clause; the match is case-sensitive.
			if (Array.IndexOf<string>(new string[] { "is", "is not", "is null", "is not null" }, condition) < 0)
			{
				string propName = tableName + "." + Name;

				// Counts the distinct values in the stored comma-separated list.
				string numOfPropListValues = "(SELECT COUNT(*) FROM (SELECT DISTINCT value FROM [innovator].[GenerateTableOfValues]" + "(" + propName + ", ',', '\\')) t$)";

				string numOfListParamValues = "(SELECT COUNT(*) FROM (SELECT DISTINCT value FROM [innovator].[GenerateTableOfValues]" + "(" + prmName + ", ',', '\\')) t$)";

				// Counts distinct stored values that match at least one search value. Matching
				// uses LIKE, so search values can carry wildcards.
				string numOfMatchedListValuesByNameProp = "(SELECT COUNT(*) FROM (SELECT DISTINCT v$1.value FROM [innovator].[GenerateTableOfValues]" + "(" + propName + ", ',', '\\') v$1 INNER JOIN [innovator].[GenerateTableOfValues]" + "(" + prmName + ", ',', '\\') v$2 ON v$1.value like v$2.value) t$)";

				// Counts distinct search values that match at least one stored value, the mirror
				// of the count above.
				string numOfMatchedListValuesByNameSearch = "(SELECT COUNT(*) FROM (SELECT DISTINCT v$2.value FROM [innovator].[GenerateTableOfValues]" + "(" + propName + ", ',', '\\') v$1 INNER JOIN [innovator].[GenerateTableOfValues]" + "(" + prmName + ", ',', '\\') v$2 ON v$1.value like v$2.value) t$)";

				string sg = this.GetSignByCondition(condition);
				if (sg == "=")
				{
					// Equality needs every stored value and every search value matched. Example:
					// stored "a,b" and search "b,a" give 2 = 2 and 2 = 2, so the row matches.
					sqlClause = string.Format(CultureInfo.InvariantCulture, "{0} = {1} AND {2} = {3}", numOfPropListValues, numOfMatchedListValuesByNameProp, numOfListParamValues, numOfMatchedListValuesByNameSearch);
				}
				else if (sg == "!=")
				{
					sqlClause = string.Format(CultureInfo.InvariantCulture, "{0} != {1} OR {2} != {3}", numOfPropListValues, numOfMatchedListValuesByNameProp, numOfListParamValues, numOfMatchedListValuesByNameSearch);
				}
				else if (sg == ">")
				{
					// A strict superset: some stored value is unmatched but every search value is
					// matched.
					sqlClause = string.Format(CultureInfo.InvariantCulture, "{0} != {1} AND {2} = {3}", numOfPropListValues, numOfMatchedListValuesByNameProp, numOfListParamValues, numOfMatchedListValuesByNameSearch);
				}
				else if (sg == ">=")
				{
					// Example for "like": stored "a,b,c" and search "a,b" give a search count of 2
					// with 2 matched, so the row matches. Search "a,d" gives 2 with 1 matched, so
					// it does not.
					sqlClause = string.Format(CultureInfo.InvariantCulture, "{0} = {1}", numOfListParamValues, numOfMatchedListValuesByNameSearch);
				}
				else if (sg == "<")
				{
					sqlClause = string.Format(CultureInfo.InvariantCulture, "{0} = {1} AND {2} != {3}", numOfPropListValues, numOfMatchedListValuesByNameProp, numOfListParamValues, numOfMatchedListValuesByNameSearch);
				}
				else if (sg == "<=")
				{
					// Example for "in": stored "a,b,c" and search "a,b" give 3 stored values but
					// only 2 matched, so the row does not match.
					sqlClause = string.Format(CultureInfo.InvariantCulture, "{0} = {1}", numOfPropListValues, numOfMatchedListValuesByNameProp);
				}
				else if (sg == "not like")
				{
					sqlClause = string.Format(CultureInfo.InvariantCulture, "{0} != {1}", numOfListParamValues, numOfMatchedListValuesByNameSearch);
				}
				else if (sg == "not in")
				{
					sqlClause = string.Format(CultureInfo.InvariantCulture, "{0} != {1}", numOfPropListValues, numOfMatchedListValuesByNameProp);
				}
				// Fills the parameter whose name was reserved at the start, after the clause that
				// refers to it has been built.
				dbCmdParams.Add(prmName, this.GetDbParamType(condition), this.GetDbParamValue(innovatorDatabase, cache, condition, value));
			}
			else
			{
				sqlClause = base.ConvertCriteriaToSqlClause(cache, innovatorDatabase, utilities, tableName, condition, value, languageCode, dbCmdParams);
			}
			return sqlClause;
		}

		internal override System.Xml.XmlElement RowToXml(CallContext cco, GetItemProxy.SelectedColumnInfo columnInfo, IInnovatorDataSet rs, System.Xml.XmlElement itemNd, bool selectIsEmpty, bool doExpand, ItemTypeInfo itemType, string columnAlias)
		{
			System.Xml.XmlElement propNd = base.RowToXml(cco, columnInfo, rs, itemNd, selectIsEmpty, doExpand, itemType, columnAlias);
			// The plain text from the base class is replaced by expanded list nodes only when a
			// sub-select list or expand is requested; "*" selects all fields when there is no
			// sub-select.
			if (!string.IsNullOrEmpty(columnInfo.SubSelectList) || doExpand)
			{
				propNd.RemoveAll();

				string subSelectList = "*";
				if (!string.IsNullOrEmpty(columnInfo.SubSelectList))
				{
					subSelectList = columnInfo.SubSelectList;
				}

				// Looks up the list by the Data_source id and converts the raw comma-separated
				// value. ImportNode is needed because the returned nodes belong to another
				// document.
				XmlNode[] mvlItems = cco.Cache.GetListFromCache(this.Data_source, CriteriaType.ListId).MVList.ConvertToXmlNodes(GetValueFromRecordSet(cco.Cache, rs, columnAlias), subSelectList, cco);
				for (int i = 0; i <= mvlItems.Length - 1; i++)
				{
					propNd.AppendChild(propNd.OwnerDocument.ImportNode(mvlItems[i], true));
				}
			}
			return propNd;
		}

		internal override ItemTypeInfo GetDataSourceItemType(ICache cache)
		{
			if (_dataSourceItemType == null)
			{
				// The data source is always the item type named "Value", looked up once and then
				// reused.
				_dataSourceItemType = cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, "Value");
			}
			return _dataSourceItemType;
		}

		internal override string GetPropertyNameForItemObject()
		{
			return Name;
		}

		internal override IPropertyDefinition GetPropertyDefinition(CallContext cco, DataSetReaderOptions options)
		{
			string ProprName = GetPropertyNameForItemObject();
			IPropertyDefinition result = null;
			// Expanded reads give lists of XElement, plain reads give lists of strings; in each
			// case a required property is non-nullable.
			if (options.HasFlag(DataSetReaderOptions.SelectSubList) || options.HasFlag(DataSetReaderOptions.DoExpand))
			{
				if (this.Is_required)
				{
					result = new PropertyDefinition<MultiValueList<XElement>>(ProprName, false);
				}
				else
				{
					result = new PropertyDefinition<MultiValueList<XElement>?>(ProprName, true);
				}
			}
			else
			{
				if (this.Is_required)
				{
					result = new PropertyDefinition<MultiValueList<string>>(ProprName, false);
				}
				else
				{
					result = new PropertyDefinition<MultiValueList<string>?>(ProprName, true);
				}
			}
			return result;
		}

		internal override void PropertyValueToItemObject(ItemObject itemObj, CallContext cco, DataSetReaderOptions options, GetItemProxy.SelectedColumnInfo columnInfo, InnovatorDataSet rs, ItemTypeInfo itemType, string prop_name)
		{
			object value = rs[this.GetColumnAlias(prop_name), null];
			bool isNullValue = value == null;
			string valueString = Conversions.ToString(value);
			IProperty ProperyObj = itemObj.Property(prop_name);
			// The property is skipped only when SelectIsEmpty is set and the column is null.
			if (!options.HasFlag(DataSetReaderOptions.SelectIsEmpty) || !isNullValue)
			{
				if (options.HasFlag(DataSetReaderOptions.SelectSubList) || options.HasFlag(DataSetReaderOptions.DoExpand))
				{
					string subSelectList = "*";
					// With DoExpand alone the sub-select stays "*", so every field of each list
					// value is included.
					if (options.HasFlag(DataSetReaderOptions.SelectSubList))
					{
						subSelectList = columnInfo.SubSelectList;
					}

					XmlNode[] mvlItems = cco.Cache.GetListFromCache(this.Data_source, CriteriaType.ListId).MVList.ConvertToXmlNodes(valueString, subSelectList, cco);
					MultiValueList<XElement> mvl = new MultiValueList<XElement>();
					for (int i = 0; i <= mvlItems.Length - 1; i++)
					{
						// Each XmlNode is written into its own XDocument to obtain an XElement for
						// the list.
						XDocument xDoc = new XDocument();
						using (XmlWriter xWriter = xDoc.CreateWriter())
						{
							mvlItems[i].WriteTo(xWriter);
						}
						mvl.Add(xDoc.Root);
					}

					// A nullable property gets null for a null column; a non-nullable one gets the
					// list built above, even when it is empty.
					if (ProperyObj.IsNullable)
					{
						Property<MultiValueList<XElement>?> nullableProp = (Property<MultiValueList<XElement>?>)ProperyObj;

						nullableProp.Value = !isNullValue ? mvl : (MultiValueList<XElement>?)null;
					}
					else
					{
						Property<MultiValueList<XElement>> mvlProp = (Property<MultiValueList<XElement>>)ProperyObj;
						mvlProp.Value = mvl;
					}
				}
				else
				{
					MultiValueList<string> mvl = default(MultiValueList<string>);
					if (!isNullValue)
					{
						mvl = new MultiValueList<string>();
						// Splits on commas without trimming, so "a, b" gives "a" and " b".
						foreach (string listValue in valueString.Split(','))
						{
							mvl.Add(listValue);
						}
					}

					if (ProperyObj.IsNullable)
					{
						Property<MultiValueList<string>?> nullableProp = (Property<MultiValueList<string>?>)ProperyObj;

						nullableProp.Value = !isNullValue ? mvl : (MultiValueList<string>?)null;
					}
					else
					{
						Property<MultiValueList<string>> mvlProp = (Property<MultiValueList<string>>)ProperyObj;
						mvlProp.Value = mvl;
					}
				}
			}
		}
	}
}
