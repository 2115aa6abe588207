/*
 * XML helpers get a non-null request or response item, load templates and write a message into a
 * response. They also read a non-empty id, create an item of a type and set or read item
 * properties.
 */
using System.Xml;

namespace Aras.Server.Core {
    internal interface IXml {
        XmlElement GetNotNullRequestItem(XmlDocument dom);

        XmlElement GetNotNullResponseItem(XmlDocument dom);

        XmlDocument GetTemplate(string template);

        void MakeResponseMessage(XmlDocument xmlDom, string msg);

        string GetNotEmptyId(XmlElement item);

        XmlElement CreateNewItem(ItemTypeInfo itemType, XmlDocument itemDom);

        void SetItemPropertyAttribute(XmlElement item, string propertyName, string attribute, string value);

        string GetItemProperty(XmlNode node, string elementXPath);
    }
}
