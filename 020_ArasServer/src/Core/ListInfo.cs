/*
 * Loads a list definition with its entries and converts multi-value property data to and from the
 * stored comma-delimited form. Create reads the list row by id or name, then puts its filter
 * values and its plain values into one array. GetRelationships separately fetches the Value or
 * Filter Value items through the server's get-item call and keeps them for later calls. MVListInfo
 * is built by Create with a back reference and uses those stored Value items to map each stored
 * token to a node. It also joins incoming value items into one escaped string. The relationship
 * stores and the helper are marked non-serialized, so they are null after deserialization.
 */
using Aras.IOME;
using Aras.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml;

namespace Aras.Server.Core
{
	[Serializable]
	public class ListInfo: ICacheable
	{
		/// <summary>
		/// Selects which relationship GetRelationships fetches and which stored field it fills.
		/// </summary>
		internal enum TypeOfRelationship
		{
			Value,
			FilterValue
		};

		#region Private Properties

		private string _id;
		private string _name;
		private string _keyedName;
		private value[] _valueArr;
		[NonSerialized]
		private MVListInfo _MVList;
		/// <summary>
		/// These are filled lazily by GetRelationships and are not serialized, so a deserialized
		/// instance fetches the items again on first use.
		/// </summary>
		[NonSerialized]
		private XmlElement[] _valueItems;
		[NonSerialized]
		private XmlElement[] _filterValueItems;

		#endregion Private Properties

		#region Private Creation Logic

		/// <summary>
		/// Starts with an empty array so that ToXml and GetGuidsItemDependsOn work on a list that
		/// has no entries.
		/// </summary>
		private ListInfo()
		{
			value[] a = new value[0];
			_valueArr = a;
		}

		#endregion Private Creation Logic

		internal string Id
		{
			get
			{
				return _id;
			}
		}

		internal string KeyedName
		{
			get
			{
				return _keyedName;
			}
		}

		internal value[] ValueArr
		{
			get
			{
				return _valueArr;
			}
		}

		internal MVListInfo MVList
		{
			get
			{
				return _MVList;
			}
		}

		#region Internal Methods

		/// <summary>
		/// Builds the instance with three queries, in this order: the list row, its filter values,
		/// then its values.
		/// </summary>
		internal static ListInfo Create(string criteria, CriteriaType criteriaType, IInnovatorDatabase connection)
		{
			string sql = " SELECT id, name, keyed_name " +
				" FROM " + connection.GetTableName("LIST");

			string whereClauseByTypeSQL = "";
			var Params = new InnovatorDBCommandParameterCollection();
			// An Id lookup binds the criteria as an item id and a Name lookup binds it as a
			// string; both use the same @id parameter name.
			switch (criteriaType)
			{
				case CriteriaType.Id:
					whereClauseByTypeSQL = " WHERE id=@id";
					Params.Add("@id", InnovatorDataType.item_, criteria);
					break;
				case CriteriaType.Name:
					whereClauseByTypeSQL = " WHERE name=@id";
					Params.Add("@id", InnovatorDataType.string_, criteria);
					break;
			}

			sql = sql + whereClauseByTypeSQL;
			ListInfo result = null as ListInfo;
			InnovatorDataSet rs = connection.ExecuteSelectCommand(sql, Params);

			// For an Id or Name lookup, a missing list throws ArgumentException naming the
			// criteria.
			if (rs.Eof)
			{
				if (criteriaType == CriteriaType.Id)
				{
					throw new ArgumentException("No Lists found with id = " + criteria);
				}
				else if (criteriaType == CriteriaType.Name)
				{
					throw new ArgumentException("No Lists found with name = " + criteria);
				}
			}

			result = new ListInfo();
			result._id = Conversions.ToString(rs["id"]);
			result._name = Conversions.ToString(rs["name"]);
			result._keyedName = Conversions.ToString(rs["keyed_name", ""]);
			// The helper keeps a reference back to this instance, so its later lookups go through
			// GetRelationships.
			result._MVList = new MVListInfo(result);

			Params.Clear();
			// The child queries bind the list id read from the row above, for both Id and Name
			// lookups.
			Params.Add("@id", InnovatorDataType.item_, result._id);
			// Formats the label expression as the connection's null-function name applied to the
			// real and default label column names, giving text of the form name(col1, col2); the
			// queries below alias it as label.
			string labelColumn = string.Format(CultureInfo.InvariantCulture, "{0}({1}, {2})",
				connection.sqlNull(), I18NHelper.GetRealColumnNm("label"), I18NHelper.GetDefaultColumnNm("label"));

			//Select values for ListDef
			sql = " SELECT [id], [value], " + labelColumn +
				" AS [label], [filter], [sort_order] " +
				" FROM " + connection.GetTableName("FILTER_VALUE") +
				" WHERE [source_id] = @id " +
				" ORDER BY [sort_order], [label]";
			rs = connection.ExecuteSelectCommand(sql, Params);
			// The array is sized only when filter values exist. Otherwise it keeps the empty array
			// from the constructor, and the resize below grows it from there.
			if (rs.RowsNumber > 0)
			{
				result._valueArr = new value[rs.RowsNumber];
			}
			// The index keeps counting across both loops, so the values land right after the
			// filter values.
			int i = 0;
			while (!rs.Eof)
			{
				// Passing true reads the filter column, which only the filter value query selects.
				result._valueArr[i] = new value(rs, true);
				rs.MoveNext();
				i++;
			}

			//Select values for List
			sql = " SELECT [id], [value], " + labelColumn +
				" AS [label], [sort_order] " +
				" FROM " + connection.GetTableName("VALUE") +
				" WHERE [source_id] = @id " +
				" ORDER BY [sort_order], [label]";
			rs = connection.ExecuteSelectCommand(sql, Params);

			if (rs.RowsNumber > 0)
			{
				// Example: 3 filter values and 2 values give an array of 5, with the values at
				// positions 3 and 4.
				Array.Resize(ref result._valueArr, result._valueArr.Length + rs.RowsNumber);

				while (!rs.Eof)
				{
					result._valueArr[i] = new value(rs, false);
					rs.MoveNext();
					i++;
				}
			}

			return result;
		}

		/// <summary>
		/// Builds a bare Item element with id and name, adding one Value child per array entry and
		/// skipping null slots.
		/// </summary>
		internal XmlElement ToXml(XmlDocument doc)
		{
			XmlElement result = doc.CreateElement("Item");

			result.SetAttribute("id", _id);
			result.SetAttribute("name", _name);

			foreach (value listDefValue in _valueArr)
			{
				if (listDefValue != null)
				{
					result.AppendChild(listDefValue.ToXml(doc));
				}
			}
			return result;
		}
		#endregion Internal Methods

		#region ICacheable interface implementation
		public string[] GetGuidsItemDependsOn()
		{
			// Slot 0 holds the list id and slots 1..n hold the entry ids, so a list with 3 entries
			// yields 4 ids.
			string[] result = new string[1 + this._valueArr.Length];
			result[0] = this._id;

			for (int i = 0; i <= _valueArr.Length - 1; i++)
			{
				result[1 + i] = this._valueArr[i].Id;
			}

			return result;
		}
		#endregion ICacheable interface implementation

		#region Valued relationship processing

		/// <summary>
		/// Returns deep copies of the list's Value or Filter Value items. The items are fetched
		/// once through cco.GetItem, and later calls reuse the stored nodes. Callers can change the
		/// copies without touching the stored nodes.
		/// </summary>
		internal XmlElement[] GetRelationships(TypeOfRelationship type, string props2Select, CallContext cco)
		{
			string relName = "Value";
			XmlElement[] relCollection = this._valueItems;
			if (type == TypeOfRelationship.FilterValue)
			{
				relName = "Filter Value";
				relCollection = this._filterValueItems;
			}

			int i = 0;

			int j = 0;
			if ((relCollection == null))
			{
				XmlDocument inDom = null;
				inDom = XML.CreateNewXMLDocument();
				XmlDocument outDom = null;
				outDom = XML.CreateNewXMLDocument();
				// The request asks for items of type relName that have this list as their
				// source_id.
				inDom.LoadXml("<Item type='" + relName + "' action='get'><source_id>" + this._id + "</source_id></Item>");
				cco.GetItem.GetItemInternal(inDom, outDom);
				// A fault in the response becomes an InnovatorServerException that carries the
				// response document.
				if (XML.HasNonZeroFault(outDom))
				{
					throw new InnovatorServerException(outDom);
				}

				// Takes the Item elements under any child of a SOAP Body. The envelope and body
				// may use the SOAP envelope namespace or no namespace.
				XmlNodeList relItems = outDom.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*/Item");
				if (type == TypeOfRelationship.Value) {
					this._valueItems = (XmlElement[])Array.CreateInstance(typeof(XmlElement), relItems.Count);
					relCollection = this._valueItems;
				} else if (type == TypeOfRelationship.FilterValue) {
					this._filterValueItems = (XmlElement[])Array.CreateInstance(typeof(XmlElement), relItems.Count);
					relCollection = this._filterValueItems;
				}
				for (i = 0; i <= relItems.Count - 1; i++)
				{
					relCollection[i] = (XmlElement)relItems[i];
				}

			}

			XmlElement[] result = (XmlElement[])Array.CreateInstance(typeof(XmlElement), relCollection.Length);

			for (i = 0; i <= relCollection.Length -1; i++) {
				result[i] = (XmlElement)relCollection[i].CloneNode(true);
			}

			// Filtering applies only when the selection is non-empty and is not "*"; an empty or
			// "*" selection keeps all child elements.
			if (result.Length > 0 && !string.IsNullOrEmpty(props2Select) && props2Select != "*")
			{
				// Names are split on commas with no trimming, so "value, label" keeps value but
				// drops label, because " label" has a leading space.
				string[] askedProps = props2Select.Split(",".ToCharArray());
				for (i = 0; i <= result.Length - 1; i++)
				{
					XmlElement rel = result[i];
					bool found = false;
					//remove not asked properties - items may be passed from cache
					foreach (XmlNode child in rel.SelectNodes("*").Cast<XmlNode>().ToList())
					{
						found = false;
						for (j = 0; j <= askedProps.Length - 1; j++)
						{
							if (askedProps[j] == child.Name)
							{
								found = true;
								break;
							}
						}
						// The loop walks a copied list of children, so removing one here does not
						// disturb the iteration.
						if (!found)
						{
							rel.RemoveChild(child);
						}
					}
				}
			}

			return result;
		}

		#endregion Valued relationship processing

		#region MVList

		/// <summary>
		/// Converts between the comma-delimited string stored for a multi-value list property and
		/// Value item nodes, using the base list's Value relationships.
		/// </summary>
		internal class MVListInfo
		{
			internal MVListInfo(ListInfo baseList)
			{
				if (baseList == null) {
					throw new ArgumentNullException("baseList");
				}
				_baseList = baseList;
			}

			/// <summary>
			/// A literal comma inside a value is stored as a backslash followed by a comma.
			/// </summary>
			const string Delimiter = ",";
			const string EscapeString = "\\";
			ListInfo _baseList;
			/// <summary>
			/// Holds the value text of each of the list's Value items, in the order
			/// GetRelationships returns the items; it is filled on the first ConvertToXmlNodes
			/// call.
			/// </summary>
			string[] _cachedValues;
			StringBuilder _sb = new StringBuilder();

			/// <summary>
			/// Converts string from database to XmlNodes according to prop_sub_select and list defenition (filter)
			/// </summary>
			/// <param name="valFromDB"></param>
			/// <param name="propSubSelect"></param>
			/// <param name="CCO"></param>
			/// <returns></returns>
			internal XmlNode[] ConvertToXmlNodes(string valFromDB, string propSubSelect, CallContext CCO) {
				int i = 0;
				int j = 0;

				if ((_cachedValues == null)) {
					XmlElement[] valueItems = _baseList.GetRelationships(ListInfo.TypeOfRelationship.Value, "", CCO);
					_cachedValues = (string[])Array.CreateInstance(typeof(string), valueItems.Length);

					for (i = 0; i <= valueItems.Length - 1; i++) {
						_cachedValues[i] = XML.GetNodeElement(valueItems[i], "value");
					}
				}

				List<XmlNode> tmpNodes = new List<XmlNode>();
				// Throws ArgumentOutOfRangeException when any token is empty. Null or empty input
				// yields no tokens and therefore an empty result.
				string[] eachValue = verifyAndParseDelimitedStr(valFromDB);
				bool bFound = false;
				XmlDocument valuesAML = null;

				// This is fetched again on every call with the requested properties. Index j lines
				// up with _cachedValues because both come from the same stored items in the same
				// order.
				var _propSubSelect = _baseList.GetRelationships(ListInfo.TypeOfRelationship.Value, propSubSelect, CCO);

				for (i = 0; i <= eachValue.Length - 1; i++) {
					bFound = false;
					for (j = 0; j <= _cachedValues.Length - 1; j++) {
						// Matching is by exact string comparison and the first hit wins, so a
						// repeated token yields a repeated node.
						if (eachValue[i] == _cachedValues[j]) {
							bFound = true;
							tmpNodes.Add(_propSubSelect[j].CloneNode(true));
							break;
						}
					}

					// "Fill in" values which are not according to list definition 
					if (!bFound) {
						// An unmatched token gets a synthetic Value item flagged is_faked='1',
						// with value and label both set to the token and a fresh id. The template
						// document is built once per call.
						if (valuesAML == null) {
							valuesAML = XML.CreateNewXMLDocument();
							valuesAML.LoadXml("<Item type='Value' is_faked='1'><label/><value/></Item>");
						}
						XmlElement fakedValueFooter = (XmlElement)(valuesAML.DocumentElement.CloneNode(true));
						fakedValueFooter.SelectSingleNode("value").InnerText = eachValue[i];
						fakedValueFooter.SelectSingleNode("label").InnerText = eachValue[i];
						fakedValueFooter.SetAttribute("id", CCO.Utilities.NewId());
						tmpNodes.Add(fakedValueFooter);
					}
				}
				return tmpNodes.ToArray();
			}

			/// <summary>
			/// Return DB-transformed content of Item property of multiselect list type (mv_list).
			/// </summary>
			/// <param name="propNd">Item property of type mv_list <Property name="multi_select_test_prop"><Item type=....</param>
			/// <param name="cco"></param>
			/// <returns></returns>
			internal string ConvertToSaveInDB(XmlElement propNd, CallContext cco) {
				// the code assumes that if NODE HAS INNER XML it is a valid XML in MP considered as subitems list. Each subitem should reflect Value relationship
				// Otherwise it is XML is CDATA in DB mp_list must support this
				// Assumption does not check namespace/internal structure thus it may break badly formed xml. It does it for performance reason
				string valueStr = null;

				// Child elements mean the property holds Value items; no children means the text
				// is already in the delimited form.
				XmlNodeList nllValues = propNd.SelectNodes("*");
				if ((nllValues.Count > 0)) {
					XmlNode ndValue = null;
					bool hasGetSubItems = false;
					string action = null;

					foreach (XmlElement ndValueFooter in nllValues) {		// loop once to determine if has get subitems
						action = ndValueFooter.GetAttribute("action");
						// Only an empty action, "get" or "skip" is accepted; any other action
						// throws before any AML runs.
						if (!string.IsNullOrEmpty(action) && action != "get" && action != "skip") {		// skip value should not be used in this context! skip after get may be used. Remove them to simplify aspx.cs code
							throw new ArgumentOutOfRangeException("propNd", "action attribute must be empty or 'get' or 'skip'");
						}

						if (action == "get") {
							hasGetSubItems = true;
						}
					}

					XmlDocument tmpInDom;
					XmlDocument tmpOutDom;
					// When at least one child has a get action, all children are wrapped in an AML
					// element and applied. The parent of the first Item in the result then
					// replaces propNd as the source of value nodes.
					if (hasGetSubItems) {
						tmpInDom = XML.CreateNewXMLDocument();
						tmpOutDom = XML.CreateNewXMLDocument();

						tmpInDom.LoadXml("<AML/>");
						foreach (XmlElement tmpNd in nllValues) {
							tmpInDom.DocumentElement.AppendChild(tmpInDom.ImportNode((XmlNode)tmpNd, true));
						}

						cco.Utilities.ApplyAML(tmpInDom, tmpOutDom);
						if (XML.HasNonZeroFault(tmpOutDom)) {
							throw new InnovatorServerException(tmpOutDom);
						}

						// do get on each value footer
						ndValue = tmpOutDom.SelectSingleNode("//Item");
						// When the response has no Item, an empty element takes its place and the
						// result is an empty string.
						if ((ndValue == null)) {
							// DB DATA ARE CONSIDERED AS VALUE FOOTERS
							propNd = tmpOutDom.CreateElement("empty");
						} else {
							propNd = (XmlElement)ndValue.ParentNode;
						}
					}
					_sb.Remove(0, _sb.Length);

					// Children without a value element, or with empty value text, are skipped.
					// Example: values "a,b" and "c" give "a\,b,c".
					foreach (XmlElement ndValueFooter in propNd.ChildNodes) {		// append all
						ndValue = ndValueFooter.SelectSingleNode("value");
						if (ndValue != null) {
							valueStr = ndValue.InnerText;
							if (!string.IsNullOrEmpty(valueStr)) {
								if (_sb.Length > 0) {
									_sb.Append(Delimiter);
								}
								_sb.Append(valueStr.Replace(Delimiter, EscapeString + Delimiter));
							}
						}
					}

					valueStr = _sb.ToString();
				}
				else
				{
					valueStr = propNd.InnerText;
					// The text is parsed only to check it: empty tokens throw, and text with no
					// tokens is stored as null.
					if (verifyAndParseDelimitedStr(valueStr).Length == 0)
					{
						valueStr = null;
					}
				}
				return valueStr;
			}

			/// <summary>
			/// Verify string for last empty items. Parse string and splits into array of strings
			/// </summary>
			/// <param name="str">string to proceed</param>
			/// <returns>splitted string into array</returns>
			/// <remarks></remarks>
			private static string[] verifyAndParseDelimitedStr(string str)
			{
				if (string.IsNullOrEmpty(str))
				{
					return new string[0];
				}

				string duplicatedDelimiter = "$";
				// order is significant here, esp. if duplicatedDelimiter is \
				if (duplicatedDelimiter == "\\")
				{
					duplicatedDelimiter = "#";
				}
				if (str == null)
				{
					str = "";
				}
				// Existing "$" characters are first escaped as "\$", so the "$$" marker that
				// stands for an escaped comma cannot collide with text from the input.
				str = str.Replace(duplicatedDelimiter, "\\" + duplicatedDelimiter);
				str = str.Replace(EscapeString + Delimiter, duplicatedDelimiter + duplicatedDelimiter);

				// Example: "a\,b,c" becomes "a$$b,c", splits into "a$$b" and "c", and is restored
				// to "a,b" and "c".
				string[] eachValue = str.Split(Delimiter.ToCharArray());

				int j = 0;
				for (j = 0; j <= eachValue.Length - 1; j++)
				{
					// We shouldn't allow empty strings.
					if (string.IsNullOrEmpty(eachValue[j]))
					{
						// So "a,,b", or a trailing comma such as "a,", throws.
						throw new ArgumentOutOfRangeException("str", "empty values are not allowed for mv_list data type property");
					}
					eachValue[j] = eachValue[j].Replace(duplicatedDelimiter + duplicatedDelimiter, Delimiter).Replace(EscapeString + duplicatedDelimiter, duplicatedDelimiter);
				}

				return eachValue;
			}
		}

		#endregion MVList

		#region value

		[Serializable]
		internal class value
		{
			private string _id;
			private string _value;
			private string _label;
			private string _filter;
			private string _sort_order;

			internal value(IInnovatorDataSet rs, bool writeFilter)
			{
				_id = Conversions.ToString(rs["id", null]);
			   _value = Conversions.ToString(rs["value", null]);
			   _label = Conversions.ToString(rs["label", null]);
				if (writeFilter)
			   {
				   _filter = Conversions.ToString(rs["filter", null]);
			   }
			   _sort_order = Conversions.ToString(rs["sort_order", null]);
			}

			internal string Id
			{
				get
				{
					return _id;
				}
			}

			internal string Value
			{
				get
				{
					return _value;
				}
			}

			internal string Label
			{
				get
				{
					return _label;
				}
			}

			internal XmlElement ToXml(XmlDocument doc)
			{
				XmlElement result = doc.CreateElement("Value");
				result.SetAttribute("id", _id);
				result.SetAttribute("value", _value);
				result.SetAttribute("label", _label);
				result.SetAttribute("filter", _filter);
				result.SetAttribute("sort_order", _sort_order);
				return result;
			}
		}

		#endregion value
	}
}
