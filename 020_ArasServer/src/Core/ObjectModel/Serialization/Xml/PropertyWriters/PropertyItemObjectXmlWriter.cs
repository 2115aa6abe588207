/*
 * Writes an item-reference property as one element. Its text is the referenced item's id, and its
 * attributes come first from the item, then from the property itself. For example, item attributes
 * id="A1" and type="Part" give <owner type="Part">A1</owner>.
 */
using System;
using System.Collections.Generic;
using System.Xml;

namespace Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters
{
	internal class PropertyItemObjectXmlWriter : IPropertyXmlWriter
	{
		#region IPropertyXmlWriter Members

		public void Write(XmlWriter xmlWriter, string propertyName, IProperty property)
		{
			ItemObject value = (ItemObject)property.GetValue();

			xmlWriter.WriteStartElement(propertyName);
			
			bool isNull = false;
			if (value == null)
			{
				xmlWriter.WriteAttributeString("is_null", "1");
				isNull = true;
			}
			else
			{
				string isNullVal = null;

				// When the property carries its own is_null attribute, the element ends here with
				// only that attribute, and no item attributes or id are written.
				if(property.Attributes.TryGetValue("is_null", out isNullVal))
				{
					xmlWriter.WriteAttributeString("is_null", isNullVal);
					xmlWriter.WriteEndElement();
					return;
				}

				foreach (KeyValuePair<string, string> propertyAttribute in value.Attributes)
				{
					if (!string.Equals(propertyAttribute.Key, "id", StringComparison.OrdinalIgnoreCase))
					{
						xmlWriter.WriteAttributeString(propertyAttribute.Key, propertyAttribute.Value);
					}
				}
			}

			foreach (KeyValuePair<string, string> propertyAttribute in property.Attributes)
			{
				// When no item is referenced, is_null was already written above, so the property's
				// own is_null is skipped to keep one attribute of that name.
				if (!isNull || !string.Equals(propertyAttribute.Key, "is_null", StringComparison.OrdinalIgnoreCase))
				{
					xmlWriter.WriteAttributeString(propertyAttribute.Key, propertyAttribute.Value);
				}
			}
			

			if (value != null)
				xmlWriter.WriteValue(value.Attributes["id"]);

			xmlWriter.WriteEndElement();
		}
		#endregion
	}
}
