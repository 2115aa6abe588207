/*
 * Declares the item reads: items of an item type by id list, a single item written into outDom,
 * the select SQL of an item type, and AML get requests run inside the server.
 */
using System.Collections.Generic;
using System.Xml;

namespace Aras.Server.Core
{
    internal interface IGetItemProxy
    {
        XmlDocument GetItem(ItemTypeInfo itemType, string[] idlist, string selectAttr, string serverEvent, string language, string levels);

        void GetSingleItem(string itemTypeName, string itemId, string selectProperties, XmlDocument outDom);

        QueryDataInfo GetSelectSql(ItemTypeInfo itemType, XmlElement item, bool maxGeneration, bool ignorePermissions);

        /// <summary>
        /// The void overload takes the response document from the caller, while the other overload
        /// returns one.
        /// </summary>
        void GetItemInternal(XmlDocument itemDom, XmlDocument passedResponseDom);

        XmlDocument GetItemInternal(XmlDocument itemDom);

        void FillItem(ItemTypeInfo itemType, IList<string> idlist, string selectAttr, string serverEvent, string language,
            string levels, string doExpandRelated, XmlDocument outDom);
    }
}
