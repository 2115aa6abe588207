using System.Xml;

namespace Aras.Server.Core
{
    /// <summary>
    /// Deletes items: those an AML delete request names, or the given ids of one item type.
    /// </summary>
    internal interface IDelete
    {
        void DeleteItem(XmlDocument passedItemDom);

        void DeleteItem(string itemTypeName, string[] ids);
    }
}
