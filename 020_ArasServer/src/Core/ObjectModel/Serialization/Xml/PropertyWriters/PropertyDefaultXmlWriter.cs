/*
 * Fallback writer that reads the value untyped through GetValue and passes it to
 * XmlWriter.WriteValue(object). That call applies XML's own formatting for the runtime type. A
 * null value on a nullable property becomes an empty element with is_null="1".
 */
using Aras.Server.Core.ObjectModel.Generic;
using System;
using System.Xml;

namespace Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters
{
    internal class PropertyDefaultXmlWriter : IPropertyXmlWriter
    {
        public void Write(XmlWriter xmlWriter, string propertyName, IProperty property)
        {
            xmlWriter.WriteStartElement(propertyName);

            // GetValue throws for an unknown property; Serialization skips those before reaching
            // here.
            Object value = property.GetValue();

            if (property.IsNullable)
            {
                if (value == null)
                {
                    xmlWriter.WriteStartAttribute("is_null");
                    xmlWriter.WriteValue("1");
                    xmlWriter.WriteEndAttribute();
                }
                else
                {
                    xmlWriter.WriteValue(value);
                }
            }
            else
            {
                xmlWriter.WriteValue(value);
            }

            xmlWriter.WriteEndElement();
        }
    }
}
