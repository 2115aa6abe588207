/*
 * Writes one named property to an XmlWriter; implementations define the output format.
 */
namespace Aras.Server.Core.ObjectModel.Serialization.Xml.PropertyWriters
{
  internal interface IPropertyXmlWriter
  {
    void Write(System.Xml.XmlWriter xmlWriter, string propertyName, IProperty property);
  }
}
