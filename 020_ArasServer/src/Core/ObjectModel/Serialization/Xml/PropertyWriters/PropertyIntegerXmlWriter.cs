/*
 * Writes an integer property as one element holding its number, or as an empty element marked
 * is_null="1" when a nullable property has no value. For example, <count>5</count> or <count
 * is_null="1" />.
 */
using System.Xml;
using Aras.Server.Core.ObjectModel.Generic;

namespace Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters
{
	internal class PropertyIntegerXmlWriter : IPropertyXmlWriter
	{
		#region IPropertyXmlWriter Members

		public void Write(XmlWriter xmlWriter, string propertyName, IProperty property)
		{
			xmlWriter.WriteStartElement(propertyName);

			// IsNullable selects the cast, so it must match whether the property holds int? or
			// int.
			if (property.IsNullable)
			{
				Property<int?> value = (Property<int?>)property;
				if (value.Value != null)
				{
					xmlWriter.WriteValue(value.Value.Value);
				}
				else
				{
					xmlWriter.WriteStartAttribute("is_null");
					xmlWriter.WriteValue("1");
					xmlWriter.WriteEndAttribute();
				}
			}
			else
			{
				Property<int> value = (Property<int>)property;
				xmlWriter.WriteValue(value.Value);
			}

			xmlWriter.WriteEndElement();
		}

		#endregion
	}
}
