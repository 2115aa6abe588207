/*
 * Writes a Boolean property as an element holding 1 or 0, and a known null as an empty element
 * with is_null="1". IsNullable picks the cast, so a nullable property must be a Property<bool?>
 * and a non-nullable one a Property<bool>, or the cast throws InvalidCastException.
 */
using Aras.Server.Core.ObjectModel.Generic;
using System;
using System.Xml;

namespace Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters
{
    internal class PropertyBooleanXmlWriter : IPropertyXmlWriter
    {
        public void Write(XmlWriter xmlWriter, string propertyName, IProperty property)
        {
            xmlWriter.WriteStartElement(propertyName);

            if (property.IsNullable)
            {
                Property<Nullable<Boolean>> nullableProperty = (Property<Nullable<Boolean>>)property;
                if (nullableProperty.Value != null)
                {
                    // true becomes "1" and false becomes "0", not the words true or false.
                    xmlWriter.WriteValue(nullableProperty.Value.Value ? "1" : "0");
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
                Property<bool> castedProperty = (Property<bool>)property;
                // Reading Value throws if the property is unknown; Serialization only calls
                // writers for known properties.
                xmlWriter.WriteValue(castedProperty.Value ? "1" : "0");
            }

            xmlWriter.WriteEndElement();
        }
    }
}
