/*
 * XML helpers for reading request and response items, loading templates, creating new items, and
 * reading or setting item properties.
 */
using System.Xml;

namespace Aras.Server.Core
{
  internal interface IXml
  {
    XmlElement GetNotNullRequestItem(XmlDocument dom);

    XmlElement GetNotNullResponseItem(XmlDocument dom);

    XmlDocument GetTemplate(string template);

    /// <summary>
    /// Declared void, so the message is written into xmlDom itself.
    /// </summary>
    void MakeResponseMessage(XmlDocument xmlDom, string msg);

    string GetNotEmptyId(XmlElement item);

    XmlElement CreateNewItem(ItemTypeInfo itemType, XmlDocument itemDom);

    void SetItemPropertyAttribute(XmlElement item, string propertyName, string attribute, string value);

    string GetItemProperty(XmlNode node, string elementXPath);
  }
}
