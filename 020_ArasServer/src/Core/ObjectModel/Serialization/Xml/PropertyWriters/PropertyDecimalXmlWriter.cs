/*
 * Writes a decimal property in invariant culture, so the separator is a period whatever the server
 * culture. A known null becomes an empty element with is_null="1". IsNullable picks
 * Property<decimal?> or Property<decimal>.
 */
using Aras.Server.Core.ObjectModel.Generic;
using System;
using System.Globalization;
using System.Xml;

namespace Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters
{
    internal class PropertyDecimalXmlWriter : IPropertyXmlWriter
    {
        public void Write(XmlWriter xmlWriter, string propertyName, IProperty property)
        {
            xmlWriter.WriteStartElement(propertyName);

            if (property.IsNullable)
            {
                Property<Nullable<Decimal>> nullableProperty = (Property<Nullable<Decimal>>)property;
                if (nullableProperty.Value != null)
                {
                    // The default format keeps the decimal's scale and adds no group separators,
                    // e.g. 1234.50m gives "1234.50".
                    xmlWriter.WriteValue(nullableProperty.Value.Value.ToString(CultureInfo.InvariantCulture.NumberFormat));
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
                Property<Decimal> castedProperty = (Property<Decimal>)property;
                // Same invariant formatting as the nullable branch.
                xmlWriter.WriteValue(castedProperty.Value.ToString(CultureInfo.InvariantCulture.NumberFormat));
            }

            xmlWriter.WriteEndElement();
        }
    }
}
