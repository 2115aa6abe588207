/*
 * Writes a Color property as # followed by six hex digits for red, green and blue; alpha is
 * dropped. A known null becomes an empty element with is_null="1". IsNullable decides between
 * casting to Property<Color?> or Property<Color>.
 */
using Aras.Server.Core.ObjectModel.Generic;
using System;
using System.Drawing;
using System.Xml;

namespace Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters
{
    internal class PropertyColorXmlWriter : IPropertyXmlWriter
    {
        public void Write(XmlWriter xmlWriter, string propertyName, IProperty property)
        {
            xmlWriter.WriteStartElement(propertyName);

            if (property.IsNullable)
            {
                Property<Nullable<Color>> nullableProperty = (Property<Nullable<Color>>)property;
                if (nullableProperty.Value != null)
                {
                    // BitConverter.ToString gives uppercase pairs joined by hyphens: R=255, G=128,
                    // B=0 becomes "FF-80-00", and removing hyphens gives "#FF8000".
                    xmlWriter.WriteValue('#' + BitConverter.ToString(new[] { nullableProperty.Value.Value.R, nullableProperty.Value.Value.G, nullableProperty.Value.Value.B }).Replace("-", String.Empty));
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
                Property<Color> castedProperty = (Property<Color>)property;
                // Same encoding as the nullable branch.
                xmlWriter.WriteValue('#' + BitConverter.ToString(new[] { castedProperty.Value.R, castedProperty.Value.G, castedProperty.Value.B }).Replace("-", String.Empty));
            }

            xmlWriter.WriteEndElement();
        }
    }
}
