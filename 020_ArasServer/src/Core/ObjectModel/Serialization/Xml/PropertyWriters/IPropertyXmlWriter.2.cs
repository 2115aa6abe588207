/*
 * Writes one named IProperty to an XmlWriter.
 */
using System.Xml;

namespace Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters
{
  internal interface IPropertyXmlWriter
  {
    void Write(XmlWriter xmlWriter, string propertyName, IProperty property);
  }
}
