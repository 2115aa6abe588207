/*
 * Writes ItemObjects as XML. Each item becomes one Item element whose attributes come from the
 * item's attribute map and whose children are its known properties. PropertyXmlWriterCreator picks
 * the writer for each property. The public XmlWriter extensions write one item or a run of sibling
 * Item elements and open no enclosing element.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using Aras.Server.Core;
using Aras.Server.Core.ObjectModel.Serialization.Xml;
using Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters;

namespace Aras.Server.Core.ObjectModel.Serialization
{
    internal static class Serialization
    {
        private static void WriteItemObjectToXmlWriter<T>(T itemObject, XmlWriter xmlWriter) where T : ItemObject
        {
            xmlWriter.WriteStartElement("Item");

            // We write attributes on Item element by explicit names
            foreach (var item in itemObject.Attributes)
            {
                // Each key becomes an XML attribute name, so a key that is not a valid XML name
                // makes the XmlWriter throw.
                xmlWriter.WriteStartAttribute(item.Key);
                xmlWriter.WriteValue(item.Value);
                xmlWriter.WriteEndAttribute();
            }

            // Iterate over all properties of Item Object
            IEnumerable<String> propertyNames = itemObject.PropertyNames;
            foreach (string propertyName in propertyNames)
            {
                IProperty property = itemObject.Property(propertyName);

                // Unknown properties are left out entirely, which differs from a known null that
                // the writers mark with is_null="1".
                if (property.IsUnknown == false)
                {
                    IPropertyXmlWriter writer = PropertyXmlWriterCreator.Create(property);
                    writer.Write(xmlWriter, propertyName, property);
                }
            }

            xmlWriter.WriteEndElement();
        }

        public static void WriteToXmlWriter<T>(this XmlWriter xmlWriter, T itemObject) where T : ItemObject
        {
            WriteItemObjectToXmlWriter(itemObject, xmlWriter);
        }

        public static void WriteToXmlWriter<T>(this XmlWriter xmlWriter, IEnumerable<T> itemObjects) where T : ItemObject
        {
            // An empty sequence writes nothing; several items become siblings inside whatever
            // element the caller has open.
            foreach (T item in itemObjects)
            {
                WriteItemObjectToXmlWriter(item, xmlWriter);
            }
        }
    }
}
