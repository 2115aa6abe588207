/*
 * Writes a double property with the round-trip format R in invariant culture, so parsing the text
 * gives back the same double. A known null becomes an empty element with is_null="1". IsNullable
 * picks Property<double?> or Property<double>.
 */
using Aras.Server.Core.ObjectModel.Generic;
using System;
using System.Globalization;
using System.Xml;

namespace Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters
{
    internal class PropertyFloatXmlWriter : IPropertyXmlWriter
    {
        public void Write(XmlWriter xmlWriter, string propertyName, IProperty property)
        {
            xmlWriter.WriteStartElement(propertyName);

            if (property.IsNullable)
            {
                Property<Nullable<Double>> nullableProperty = (Property<Nullable<Double>>)property;
                if (nullableProperty.Value != null)
                {
                    // With R, 0.1 stays "0.1" and 1e20 is written as "1E+20".
                    xmlWriter.WriteValue(nullableProperty.Value.Value.ToString("R", CultureInfo.InvariantCulture.NumberFormat));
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
                Property<Double> castedProperty = (Property<Double>)property;
                // Same round-trip formatting as the nullable branch.
                xmlWriter.WriteValue(castedProperty.Value.ToString("R", CultureInfo.InvariantCulture.NumberFormat));
            }

            xmlWriter.WriteEndElement();
        }
    }
}
