/*
 * Writes a DateTime property as the string DateTimeConverter.ToLocalString builds from the value
 * and the property's tz_name attribute. A known null becomes an empty element with is_null="1" and
 * needs no attribute. IsNullable selects the cast to Property<DateTime?> or Property<DateTime>.
 */
using Aras.Server.Core.ObjectModel.Generic;
using Aras.I18NUtils;
using System;
using System.Xml;

namespace Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters
{
    internal class PropertyDateTimeXmlWriter : IPropertyXmlWriter
    {
        public void Write(XmlWriter xmlWriter, string propertyName, IProperty property)
        {
            xmlWriter.WriteStartElement(propertyName);

            if(property.IsNullable) 
            {
                Property<Nullable<DateTime>> nullableProperty = (Property<Nullable<DateTime>>)property;
                if (nullableProperty.Value != null)
                {
                    // tz_name must be present: Attributes is a plain Dictionary, so a missing key
                    // throws KeyNotFoundException, as happens after Cleanup or Clone.
                    String s = DateTimeConverter.ToLocalString(nullableProperty.Attributes["tz_name"], nullableProperty.Value.Value);
                    xmlWriter.WriteValue(s);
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
                Property<DateTime> castedProperty = (Property<DateTime>)property;
                // The non-nullable path always needs tz_name, since it has no null case.
                String s = DateTimeConverter.ToLocalString(castedProperty.Attributes["tz_name"], castedProperty.Value);
                xmlWriter.WriteValue(s);
            }

            xmlWriter.WriteEndElement();
        }
    }
}
