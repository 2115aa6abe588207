/*
 * Translates an AML query element into a SharePoint CAML Where fragment. The constructor keeps a
 * private copy of a document library definition whose SPField items map each AML property name to
 * a SharePoint field name and type. FromAmlToCaml walks the query recursively through
 * ProcessChildren. There, and, or and not children become nested logical elements, and every other
 * child becomes a comparison built by AddCondition. AddCondition picks a CAML operator from the
 * condition attribute and either hands off to a Process helper or calls InsertOperAndValue
 * directly. Unsupported shapes raise FormatException, and a query that yields no CAML returns
 * null.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Xml;
using Aras.Net;

namespace Aras.Tools
{
	public class QueryConverter
	{
		private const string WILD_CARD_AST = "*";
		private const string WILD_CARD_PER = "%";
		private readonly XmlDocument _amlDocumentLibraryDefinition;

		/// <summary>
		/// None marks a plain property element, and also the top-level call. And and Or name the
		/// CAML grouping element to open. Not inverts the single condition inside it.
		/// </summary>
		private enum LogicalElemenet
		{
			None,
			And,
			Or,
			Not
		}

		[SuppressMessage("Microsoft.Design", "CA1059:MembersShouldNotExposeCertainConcreteTypes", MessageId = "System.Xml.XmlNode")]
		public QueryConverter(XmlElement amlDocLibDef)
		{
			_amlDocumentLibraryDefinition = WindowsAuthenticationHelper.CreateXmlDocument();
			if (amlDocLibDef != null)
			{
				// Loading from OuterXml makes an independent document, so later edits to the
				// caller's element don't change the field mapping.
				_amlDocumentLibraryDefinition.LoadXml(amlDocLibDef.OuterXml);
			}
		}

		[SuppressMessage("Microsoft.Design", "CA1059:MembersShouldNotExposeCertainConcreteTypes", MessageId = "System.Xml.XmlNode")]
		public XmlDocument FromAmlToCaml(XmlElement amlQuery)
		{
			// A null query, or one without children, returns null instead of an empty Where.
			if (amlQuery == null || amlQuery.ChildNodes.Count == 0)
			{
				return null;
			}

			XmlDocument doc = WindowsAuthenticationHelper.CreateXmlDocument();
			doc.LoadXml("<Where/>");

			XmlNode node = doc.SelectSingleNode("//Where");
			// Starting with None makes ProcessChildren treat the query element as the top level.
			ProcessChildren(amlQuery, node, LogicalElemenet.None);

			// This happens when every child was dropped, for example when the only child was
			// locked_by_id, a like with a lone wildcard, or an unknown condition.
			if (!doc.DocumentElement.HasChildNodes)
				return null;

			return doc;
		}

		/// <summary>
		/// Copies one AML level into the CAML tree. It opens an And or Or element under
		/// camlCurrentNode for the current logical kind, then converts each child either as a
		/// condition or by recursing with the child's own logical kind. At the top level it removes
		/// a locked_by_id child from the caller's AML element itself.
		/// </summary>
		private void ProcessChildren(XmlNode amlCurrentNode, XmlNode camlCurrentNode, LogicalElemenet currentLogicalElemenet)
		{
			// Cut out "locked_by/locked_by_id" -- not supported by MOSS.
			// Other workflow/lifecycle native fields are supported by place "AND". E.g.:
			// current_state=dataX -> [WHERE XXXX] AND XXXX
			// is_current=1 -> [WHERE XXXX] AND XXXX
			//
			const string LockeByName = "locked_by_id";
			if (currentLogicalElemenet == LogicalElemenet.None)
			{
				// Only for the top-level call, when we have just child elements and don't have node like:
				// <WHERE>
				//   <AND>..</AND>
				//   <AND>..</AND>
				// </WHERE>
				XmlNode lockedByNode = null;

				foreach (XmlNode childNode in amlCurrentNode.ChildNodes)
				{
					// Only the first locked_by_id child is removed, matched on the element's full
					// name.
					if (childNode.Name == LockeByName)
					{
						lockedByNode = childNode;
						break;
					}
				}
				if (lockedByNode != null)
					amlCurrentNode.RemoveChild(lockedByNode);

				// Two or more remaining top-level children are joined with And. For example, name
				// and state children give Where, And, then two Eq elements. A single child is
				// written directly under Where.
				if (amlCurrentNode.ChildNodes.Count > 1)
					currentLogicalElemenet = LogicalElemenet.And;
			}


			// The new And or Or element becomes the parent for every child at this level, so
			// nested groups appear inside it.
			if (currentLogicalElemenet == LogicalElemenet.And)
				camlCurrentNode = AddChildElement(camlCurrentNode, "And");
			else if (currentLogicalElemenet == LogicalElemenet.Or)
				camlCurrentNode = AddChildElement(camlCurrentNode, "Or");

			// 'not' logical element convert differently then other.
			if (currentLogicalElemenet == LogicalElemenet.Not)
			{
				// Not produces no CAML element of its own; its single child's condition is
				// inverted instead. For example, a not around size with condition gt and value 5
				// becomes gt, then le, then Leq on size.
				if (amlCurrentNode.ChildNodes.Count > 1)
					throw new FormatException(string.Format(CultureInfo.CurrentCulture, "Only one child is allowed inside <not> - {0}", amlCurrentNode.OuterXml));
				NegateCondition(amlCurrentNode.ChildNodes[0], camlCurrentNode);
				return;
			}

			// Verify for next logical conditions - 'and', 'or', 'not'
			foreach (XmlNode chNode in amlCurrentNode.ChildNodes)
			{
				// Logical names are matched on local name, ignoring case, so both AND and and open
				// a group.
				LogicalElemenet nextLogicalElement = FindLogical(chNode);

				if (nextLogicalElement == LogicalElemenet.None)
				{
					AddCondition(chNode, camlCurrentNode);
				}
				else
				{
					ProcessChildren(chNode, camlCurrentNode, nextLogicalElement);
				}
			}
		}

		private static LogicalElemenet FindLogical(XmlNode amlNode)
		{
			LogicalElemenet result = LogicalElemenet.None;
			string localName = amlNode.LocalName.ToUpperInvariant();

			switch (localName)
			{
				case "OR":
					result = LogicalElemenet.Or;
					break;
				case "NOT":
					result = LogicalElemenet.Not;
					break;
				case "AND":
					result = LogicalElemenet.And;
					break;
			}

			return result;
		}

		/// <summary>
		/// Appends the new element to the parent and returns it, so callers can build nested nodes
		/// by feeding the result back in.
		/// </summary>
		private static XmlNode AddChildElement(XmlNode pnode, string elementName)
		{
			return pnode.AppendChild(pnode.OwnerDocument.CreateElement(elementName));
		}

		/// <summary>
		/// Replaces the child's condition with its opposite and converts the result as an ordinary
		/// condition. A missing attribute counts as eq and becomes ne. Values not listed pass
		/// through unchanged. Because like turns into not like, which AddCondition rejects, a
		/// negated like raises FormatException.
		/// </summary>
		private void NegateCondition(XmlNode amlCurrentNode, XmlNode camlCurrentNode)
		{
			XmlAttribute conditionAttr = amlCurrentNode.Attributes["condition"];
			string amlCondition = conditionAttr == null ? "_NONE_" : conditionAttr.Value.ToUpperInvariant();

			switch (amlCondition)
			{
				case "_NONE_":
				case "EQ":
					amlCondition = "ne";
					break;
				case "NE":
					amlCondition = "eq";
					break;
				case "GE":
					amlCondition = "lt";
					break;
				case "GT":
					amlCondition = "le";
					break;
				case "LE":
					amlCondition = "gt";
					break;
				case "LT":
					amlCondition = "ge";
					break;
				case "LIKE":
					amlCondition = "not like";
					break;
				case "NOT LIKE":
					amlCondition = "like";
					break;
				case "BETWEEN":
					amlCondition = "not between";
					break;
				case "IN":
					amlCondition = "not in";
					break;
				case "IS":
					amlCondition = "is not";
					break;
				case "IS NULL":
					amlCondition = "is not null";
					break;
				case "IS NOT":
					amlCondition = "is";
					break;
				case "IS NOT NULL":
					amlCondition = "is null";
					break;
			}

			AddCondition(amlCurrentNode, camlCurrentNode, amlCondition);
		}

		private void AddCondition(XmlNode amlCurrentNode, XmlNode camlCurrentNode)
		{
			XmlAttribute conditionAttr = amlCurrentNode.Attributes["condition"];
			// Without a condition attribute, the marker _NONE_ is used, which AddCondition treats
			// as equality.
			string amlCondition = conditionAttr == null ? "_NONE_" : conditionAttr.Value;
			AddCondition(amlCurrentNode, camlCurrentNode, amlCondition);
		}

		private void AddCondition(XmlNode amlCurrentNode, XmlNode camlCurrentNode, string amlCondition)
		{
			string amlFieldName = amlCurrentNode.LocalName;

			// AML property 'id' is the Item unique key, which maps to 'sp_guid'
			if (amlFieldName == "id")
				amlFieldName = "sp_guid";

			// Looks up the SPField item whose property_name equals the AML element name.
			// InsertOperAndValue reads sp_field_name and sp_field_type from that item.
			XmlNode amlFieldDef = _amlDocumentLibraryDefinition.SelectSingleNode(
					String.Format(CultureInfo.InvariantCulture, "//Item[@type='SPField' and property_name='{0}']", amlFieldName));

			// Conditions are matched ignoring case. An unknown condition falls to default and adds
			// nothing.
			amlCondition = amlCondition.ToUpperInvariant();

			switch (amlCondition)
			{
				case "_NONE_":
				case "EQ":
					InsertOperAndValue("Eq", camlCurrentNode, amlFieldDef, amlCurrentNode.InnerText);
					break;
				case "NE":
					InsertOperAndValue("Neq", camlCurrentNode, amlFieldDef, amlCurrentNode.InnerText);
					break;
				case "GE":
					InsertOperAndValue("Geq", camlCurrentNode, amlFieldDef, amlCurrentNode.InnerText);
					break;
				case "GT":
					InsertOperAndValue("Gt", camlCurrentNode, amlFieldDef, amlCurrentNode.InnerText);
					break;
				case "LE":
					InsertOperAndValue("Leq", camlCurrentNode, amlFieldDef, amlCurrentNode.InnerText);
					break;
				case "LT":
					InsertOperAndValue("Lt", camlCurrentNode, amlFieldDef, amlCurrentNode.InnerText);
					break;
				case "LIKE":
					ProcessLikeCondition(amlCurrentNode, camlCurrentNode, amlFieldDef);
					break;
				case "NOT LIKE":
					throw new FormatException(string.Format(CultureInfo.CurrentCulture, "'not like' condition is impossible to convert to CAML: {0}", amlCurrentNode.OuterXml));
				case "BETWEEN":
					ProcessBetweenCondition(amlCurrentNode, camlCurrentNode, amlFieldDef);
					break;
				case "NOT BETWEEN":
					ProcessNotBetweenCondition(amlCurrentNode, camlCurrentNode, amlFieldDef);
					break;
				case "IN":
					ProcessInCondition(amlCurrentNode, camlCurrentNode, amlFieldDef);
					break;
				case "NOT IN":
					ProcessNotInCondition(amlCurrentNode, camlCurrentNode, amlFieldDef);
					break;
				case "IS":
					ProcessIsCondition(amlCurrentNode, camlCurrentNode, amlFieldDef);
					break;
				case "IS NOT":
					// This case ignores the element's text and always writes an IsNotNull test.
					InsertOperAndValue("IsNotNull", camlCurrentNode, amlFieldDef, null);
					break;
				case "IS NULL":
					ProcessIsNullCondition(amlCurrentNode, camlCurrentNode, amlFieldDef);
					break;
				case "IS NOT NULL":
					ProcessIsNotNullCondition(amlCurrentNode, camlCurrentNode, amlFieldDef);
					break;
				default:
					break;
			}
		}

		/// <summary>
		/// Turns an AML like pattern with * or % wildcards into CAML. '*abc*' gives Contains abc.
		/// 'abc*' gives BeginsWith abc. 'ab*cd*' gives And of BeginsWith ab and Contains cd. 'abc'
		/// gives Eq abc.
		/// </summary>
		private static void ProcessLikeCondition(XmlNode amlCurrentNode, XmlNode camlCurrentNode, XmlNode amlFieldDef)
		{
			string amlValue = amlCurrentNode.InnerText.Trim();

			if (amlValue.StartsWith(WILD_CARD_AST, StringComparison.OrdinalIgnoreCase) || amlValue.StartsWith(WILD_CARD_PER, StringComparison.OrdinalIgnoreCase))
			{
				// A lone wildcard matches everything, so no condition is added at all.
				if (amlValue.Length == 1)
					return;

				amlValue = amlValue.Substring(1);

				if (amlValue.EndsWith(WILD_CARD_AST, StringComparison.OrdinalIgnoreCase) || amlValue.EndsWith(WILD_CARD_PER, StringComparison.OrdinalIgnoreCase))
					amlValue = amlValue.Substring(0, amlValue.Length - 1);

				InsertOperAndValue("Contains", camlCurrentNode, amlFieldDef, amlValue);
			}
			else
			{
				if (amlValue.EndsWith(WILD_CARD_AST, StringComparison.OrdinalIgnoreCase) || amlValue.EndsWith(WILD_CARD_PER, StringComparison.OrdinalIgnoreCase))
				{
					amlValue = amlValue.Substring(0, amlValue.Length - 1);

					// Try to find WILD_CARD in the middle
					int asteriskWildPos = amlValue.IndexOf(WILD_CARD_AST, StringComparison.OrdinalIgnoreCase);
					int percentWildPos = amlValue.IndexOf(WILD_CARD_PER, StringComparison.OrdinalIgnoreCase);

					// Takes the larger of the two positions, so when only one kind of wildcard
					// occurs, its index wins over the other's -1. For 'a%b*c', this picks 3.
					int wildCardPos = asteriskWildPos >= percentWildPos ? asteriskWildPos : percentWildPos;

					// Position 0 can't occur here because leading wildcards were handled above, so
					// a value greater than 0 means a wildcard in the middle and -1 means none.
					if (wildCardPos > 0)
					{
						XmlNode andNode = AddChildElement(camlCurrentNode, "And");

						string first = amlValue.Substring(0, wildCardPos);
						string second = amlValue.Substring(wildCardPos + 1);
						InsertOperAndValue("BeginsWith", andNode, amlFieldDef, first);
						InsertOperAndValue("Contains", andNode, amlFieldDef, second);
					}
					else
					{
						InsertOperAndValue("BeginsWith", camlCurrentNode, amlFieldDef, amlValue);
					}
				}
				else
				{
					InsertOperAndValue("Eq", camlCurrentNode, amlFieldDef, amlValue);
				}
			}
		}

		/// <summary>
		/// Splits the text at the first 'and', ignoring case, into an inclusive range. '1 and 10'
		/// gives And of Geq 1 and Leq 10. Blank text, or text without 'and', raises
		/// FormatException.
		/// </summary>
		private static void ProcessBetweenCondition(XmlNode amlCurrentNode, XmlNode camlCurrentNode, XmlNode amlFieldDef)
		{
			int andPos = -1;
			string amlValue = amlCurrentNode.InnerText;

			if (amlValue == null || amlValue.Trim().Length == 0 || (andPos = amlValue.ToUpperInvariant().IndexOf("AND", StringComparison.OrdinalIgnoreCase)) == -1)
				throw new FormatException(
					string.Format(CultureInfo.CurrentCulture,
											  "Wrong format of value for 'between' condition in the node '{0}'", amlCurrentNode.OuterXml));

			string valueFrom = amlValue.Substring(0, andPos).Trim();
			string valueTo = amlValue.Substring(andPos + 3).Trim();

			XmlNode andNode = AddChildElement(camlCurrentNode, "And");
			InsertOperAndValue("Geq", andNode, amlFieldDef, valueFrom);
			InsertOperAndValue("Leq", andNode, amlFieldDef, valueTo);
		}

		/// <summary>
		/// The complement of between: '1 and 10' gives Or of Lt 1 and Gt 10.
		/// </summary>
		private static void ProcessNotBetweenCondition(XmlNode amlCurrentNode, XmlNode camlCurrentNode, XmlNode amlFieldDef)
		{
			int andPos = -1;
			string amlValue = amlCurrentNode.InnerText;

			if (amlValue == null || amlValue.Trim().Length == 0 || (andPos = amlValue.ToUpperInvariant().IndexOf("AND", StringComparison.OrdinalIgnoreCase)) == -1)
				throw new FormatException(
					string.Format(CultureInfo.CurrentCulture,
											  "Wrong format of value for 'between' condition in the node '{0}'", amlCurrentNode.OuterXml));

			string valueFrom = amlValue.Substring(0, andPos).Trim();
			string valueTo = amlValue.Substring(andPos + 3).Trim();

			XmlNode orNode = AddChildElement(camlCurrentNode, "Or");
			InsertOperAndValue("Lt", orNode, amlFieldDef, valueFrom);
			InsertOperAndValue("Gt", orNode, amlFieldDef, valueTo);
		}

		private static void ProcessInCondition(XmlNode amlCurrentNode, XmlNode camlCurrentNode, XmlNode amlFieldDef)
		{
			string amlValue = amlCurrentNode.InnerText;
			// Splits on commas only: 'a,b,c' gives Or of three Eq elements. The values are used
			// exactly as split.
			string[] values = amlValue.Split(new[] { ',' });

			XmlNode orNode = AddChildElement(camlCurrentNode, "Or");
			foreach (string value in values)
			{
				InsertOperAndValue("Eq", orNode, amlFieldDef, value);
			}
		}

		private static void ProcessNotInCondition(XmlNode amlCurrentNode, XmlNode camlCurrentNode, XmlNode amlFieldDef)
		{
			string amlValue = amlCurrentNode.InnerText;
			// 'a, b' gives And of Neq a and Neq b, with each value trimmed.
			string[] values = amlValue.Split(new[] { ',' });

			XmlNode andNode = AddChildElement(camlCurrentNode, "And");
			foreach (string value in values)
			{
				InsertOperAndValue("Neq", andNode, amlFieldDef, value.Trim());
			}
		}

		private static void ProcessIsCondition(XmlNode amlCurrentNode, XmlNode camlCurrentNode, XmlNode amlFieldDef)
		{
			string amlValue = amlCurrentNode.InnerText;

			// Only the text null is accepted, in any case and with surrounding spaces ignored, and
			// it becomes IsNull.
			if (amlValue.ToUpperInvariant().Trim() != "NULL")
				throw new FormatException(
					string.Format(CultureInfo.CurrentCulture, "Wrong format of value for condition='is' (must be 'null'):  {0}",
											  amlCurrentNode.OuterXml));

			InsertOperAndValue("IsNull", camlCurrentNode, amlFieldDef, null);
		}

		private static void ProcessIsNullCondition(XmlNode amlCurrentNode, XmlNode camlCurrentNode, XmlNode amlFieldDef)
		{
			string amlValue = amlCurrentNode.InnerText;

			// 'is null' and 'is not null' expect an empty element, and whitespace alone is
			// allowed.
			if (amlValue.Trim().Length != 0)
				throw new FormatException(
					string.Format(CultureInfo.CurrentCulture, "Wrong format of value for condition='is null' (must be empty):  {0}",
											  amlCurrentNode.OuterXml));

			InsertOperAndValue("IsNull", camlCurrentNode, amlFieldDef, null);
		}

		private static void ProcessIsNotNullCondition(XmlNode amlCurrentNode, XmlNode camlCurrentNode, XmlNode amlFieldDef)
		{
			string amlValue = amlCurrentNode.InnerText;

			if (amlValue.Trim().Length != 0)
				throw new FormatException(
					string.Format(CultureInfo.CurrentCulture, "Wrong format of value for condition='is not null' (must be empty):  {0}",
											  amlCurrentNode.OuterXml));

			InsertOperAndValue("IsNotNull", camlCurrentNode, amlFieldDef, null);
		}

		/// <summary>
		/// Writes an operator element under parentNode holding a FieldRef with the SharePoint field
		/// name and a Value with its type. The field definition must exist and contain
		/// sp_field_name and sp_field_type.
		/// </summary>
		private static void InsertOperAndValue(string oper, XmlNode parentNode, XmlNode spFieldDefinitionInAML, string fieldValue)
		{
			string spFieldName = spFieldDefinitionInAML.SelectSingleNode("sp_field_name").InnerText;
			string spFieldType = spFieldDefinitionInAML.SelectSingleNode("sp_field_type").InnerText;

			XmlNode operNode = AddChildElement(parentNode, oper);

			XmlElement fieldNameNode = (XmlElement)AddChildElement(operNode, "FieldRef");
			fieldNameNode.SetAttribute("Name", spFieldName);

			XmlElement fieldValueNode = (XmlElement)AddChildElement(operNode, "Value");
			fieldValueNode.SetAttribute("Type", spFieldType);

			//To work around an issue when the local server is NOT on Pacific time, we need to set the IncludeTimeValue attribute
			if (spFieldType == "DateTime" && fieldValue != null && IncludeTimeValue(fieldValue))
				fieldValueNode.SetAttribute("IncludeTimeValue", "TRUE");

			// For DateTime fields, null or '__now()' becomes Now. A date-only value in yyyy-MM-dd
			// form gets 'T00:00:00Z' appended. A full date-time value is written as given.
			if (spFieldType == "DateTime")
			{
				if (fieldValue == null || fieldValue.Trim() == "__now()")
				{
					fieldValueNode.InnerXml = "<Now/>";
				}
				else
				{
					fieldValueNode.InnerText = IncludeTimeValue(fieldValue) ? fieldValue : String.Format(CultureInfo.InvariantCulture, "{0}T00:00:00Z", fieldValue);
				}
			}
			else if (fieldValue != null)
			{
				fieldValueNode.InnerText = fieldValue;
			}
		}

		private static bool IncludeTimeValue(string fieldValue)
		{
			// Position 10 is checked because a yyyy-MM-dd date is exactly ten characters long.
			return fieldValue.Length > 10 && fieldValue[10] == 'T'; // ISO 8601 date-time has 'T' after the date part
		}
	}
}
