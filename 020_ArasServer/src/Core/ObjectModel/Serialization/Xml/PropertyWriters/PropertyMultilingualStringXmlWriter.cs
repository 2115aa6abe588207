/*
 * Writes a multilingual string property as one sibling element per language code, each tagged with
 * xml:lang and holding that language's text. When the property carries an xmlns attribute, every
 * element is written in that namespace, using the prefix from the property name. A nullable
 * property with no value gives a single element with is_null="1".
 */
using System;
using Aras.Server.Core.ObjectModel.Generic;
using System.Xml;
using Aras.Server.Core.ObjectModel.InnovatorTypes;
using System.Text;

namespace Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters
{
	internal class PropertyMultilingualStringXmlWriter : IPropertyXmlWriter
	{
		#region IPropertyXmlWriter Members

		public void Write(XmlWriter xmlWriter, string propertyName, IProperty property)
		{
			string xmlns = null;
			if (!property.Attributes.TryGetValue("xmlns", out xmlns))
				xmlns = null;

			if (property.IsNullable)
			{
				var multiStr = (Property<MultilingualString?>)property;
				if (multiStr.Value != null)
					WriteMultilingualString(propertyName, multiStr.Value.Value, xmlWriter, xmlns);
				else
				{
					xmlWriter.WriteStartElement(propertyName);
					xmlWriter.WriteAttributeString("is_null", "1");
					xmlWriter.WriteEndElement();
				}
			}
			else
			{
				var multiStr = (Property<MultilingualString>)property;
				WriteMultilingualString(propertyName, multiStr.Value, xmlWriter, xmlns);
			}
		}

		private static void WriteMultilingualString(string prop_name, MultilingualString value, XmlWriter xmlWriter, string xmlns)
		{
			// An empty LanguageCodes set writes nothing for a non-null value, not even an empty
			// element.
			foreach (string langCode in value.LanguageCodes)
			{
				string localName = null;
				string prefix = null;
				bool nsNotExist = string.IsNullOrEmpty(xmlns);
				if (nsNotExist)
				{
					localName = prop_name;
				}
				else
				{
					// With a namespace, the name must have the form prefix:local. "i18n:label"
					// gives prefix i18n and local name label; a name without a colon throws here.
					var split = prop_name.Split(':');
					localName = split[1];
					prefix = split[0];
				}
				if (nsNotExist)
					xmlWriter.WriteStartElement(localName);
				else
					xmlWriter.WriteStartElement(prefix, localName, xmlns);


				string val = value.GetString(langCode);
				if (val == null)
				{
					xmlWriter.WriteAttributeString("is_null", "1");
					xmlWriter.WriteAttributeString("lang", "http://www.w3.org/XML/1998/namespace", langCode);
				}
				else
				{
					xmlWriter.WriteAttributeString("lang", "http://www.w3.org/XML/1998/namespace", langCode);
					xmlWriter.WriteString(val);
				}

				xmlWriter.WriteEndElement();
			}
		}

		#endregion
	}
}
