/*
 * Declares two ways to add items, each reading one XML document and filling another.
 */
using System.Xml;

namespace Aras.Server.Core
{
    internal interface IAddItemProxy
    {
        void AddItem(XmlDocument itemDom, XmlDocument responseDom);

        void AddItemEx(XmlDocument inDom, XmlDocument outDom, string parentTypeName);
    }
}
