/*
 * Holds the identity of an item for messages: its type name, id, config id, generation and
 * optional aggregation data. The constructor reads these values from the given element. When the
 * config id or the generation is missing, it queries the server by type and id to fill them in.
 * The values are then exposed through read-only properties.
 */
using System;
using System.Globalization;
using System.Security;
using System.Xml;
using Aras.Server.Core;

namespace Aras.Server.SSVC
{
    class ItemForMessages
    {
        private CallContext CCO;
        private AggregationData _aggregationData;
        private string _typeName, _id, _configId, _generation;

        internal ItemForMessages(CallContext CCO, XmlElement item)
        {
            this.CCO = CCO;

            // The type name comes from the ItemType cache when an itemtype id is present.
            // Otherwise it comes from the element's type attribute.
            var typeId = CCO.XML.GetItemProperty(item, "itemtype");

            if (!String.IsNullOrEmpty(typeId))
            {
                ItemTypeInfo uncastTypeName = CCO.Cache.GetItemTypeFromCache(CriteriaType.ID, typeId);
                _typeName = uncastTypeName.Name;
            }
            else
            {
                _typeName = item.GetAttribute("type");
            }

            var aggregationString = item.GetAttribute("aggregation_data");

            // When there is no aggregation_data attribute, AggregationData stays null.
            if (!String.IsNullOrEmpty(aggregationString))
            {
                _aggregationData = (AggregationData)SSVCManager.DeserializeDataStringToObject(aggregationString, typeof(AggregationData));
            }

            _id = CCO.XML.GetItemProperty(item, "id");
            _configId = CCO.XML.GetItemProperty(item, "config_id");
            _generation = CCO.XML.GetItemProperty(item, "generation");

            // If either value is missing, both are read again from the server, so a value that was
            // present is replaced too.
            if (String.IsNullOrEmpty(_configId) || String.IsNullOrEmpty(_generation))
            {
                var itemWithFullData = GetFullItemData(_typeName, _id);

                _configId = CCO.XML.GetItemProperty(itemWithFullData, "config_id");
                _generation = CCO.XML.GetItemProperty(itemWithFullData, "generation");
            }
        }

        /// <summary>
        /// Fetches only config_id, generation, id and type, with the type and id escaped into the
        /// AML. The item is taken from the response through GetNotNullResponseItem.
        /// </summary>
        private XmlElement GetFullItemData(string type, string id)
        {
            var itemQuery = XML.CreateNewXMLDocument();
            itemQuery.LoadXml(
                string.Format(CultureInfo.InvariantCulture, "<Item action='get' type='{0}' id='{1}' select='config_id,generation,id,type'></Item>", SecurityElement.Escape(type), SecurityElement.Escape(id)));
            var result = XML.CreateNewXMLDocument();
            CCO.GetItem.GetItemInternal(itemQuery, result);
            return CCO.XML.GetNotNullResponseItem(result);
        }

        internal AggregationData AggregationData
        {
            get 
            {
                return _aggregationData; 
            }
        }

        internal string TypeName
        {
            get
            {
                return _typeName; 
            }
        }

        internal string Id
        {
            get
            {
                return _id;
            }
        }

        internal string ConfigId
        {
            get
            {
                return _configId;
            }
        }

        internal string Generation
        {
            get
            {
                return _generation;
            }
        }
    }
}
