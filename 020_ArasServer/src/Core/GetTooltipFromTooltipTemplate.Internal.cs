/*
 * Produces tooltip text for an item. It reads a tooltip template from a property of a container
 * item, fills it through SSVCManager.GetTooltipFromTooltipTemplate using the required item data
 * and the item type name, and writes the text into the Result element of the output. When
 * required_items or the template is empty, the template is written as fetched, which may be an
 * empty string.
 */
using System;
using System.Globalization;
using System.Security;
using System.Xml;
using Aras.Server.SSVC;
using System.Linq;

namespace Aras.Server.Core
{
    internal class GetTooltipFromTooltipTemplate : CCProxy, IInternalMethod
    {
        internal GetTooltipFromTooltipTemplate(CallContext callContext) : base(callContext) { }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var ssvcManager = new SSVCManager(CCO);
            var item = CallContext.XML.GetNotNullRequestItem(inDom);

            var containerId = CallContext.XML.GetItemProperty(item, "tooltip_container_id");
            var containerType = CallContext.XML.GetItemProperty(item, "tooltip_container_name");
            var propertyName = CallContext.XML.GetItemProperty(item, "tooltip_property_name");
            // The template is the value of propertyName on the container item; any missing
            // argument or failed lookup yields an empty string.
            var tooltipTemplate = GetItemPropertyHelper(containerType, containerId, propertyName);

            var itemsData = CallContext.XML.GetItemProperty(item, "required_items");

            if (!String.IsNullOrEmpty(itemsData) && !String.IsNullOrEmpty(tooltipTemplate))
            {
                var itemType = CallContext.XML.GetItemProperty(item, "item_type_name");
                // The item type name is used directly if sent; otherwise it is resolved from
                // item_type_id by reading that ItemType's name.
                if (string.IsNullOrEmpty(itemType))
                {
                    var itemTypeId = CallContext.XML.GetItemProperty(item, "item_type_id");
                    if (!string.IsNullOrEmpty(itemTypeId))
                        itemType = GetItemPropertyHelper("ItemType", itemTypeId, "name");
                }

                // required_items is a comma list of key:value pairs, so "a:1,b:2" becomes {a → 1,
                // b → 2}. A duplicate key makes ToDictionary throw ArgumentException, and an entry
                // without a colon throws IndexOutOfRangeException.
                var realItemsDependencies = (from item2 in itemsData.Split(',')
                                             select item2.Split(':'))
                                .ToDictionary(splitItem => splitItem[0], splitItem => splitItem[1]);

                tooltipTemplate = ssvcManager.GetTooltipFromTooltipTemplate(tooltipTemplate, realItemsDependencies, itemType);
            }

            outDom.RemoveAll();
            CCProxy.MakeBordersInternal(outDom);
            // If MakeBordersInternal leaves no document element, the output stays empty.
            if (outDom.DocumentElement != null)
            {
                var resultNode = outDom.DocumentElement.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result");
                // InnerText stores the tooltip as escaped text, so any markup in it is not parsed
                // as XML.
                resultNode.InnerText = tooltipTemplate;
            }
        }

        /// <summary>
        /// Empty arguments, a faulted get and ItemTypeNotFoundException all collapse to
        /// string.Empty; other exceptions propagate to the caller.
        /// </summary>
        private string GetItemPropertyHelper(string type, string id, string select)
        {
            if (string.IsNullOrEmpty(type) || string.IsNullOrEmpty(id) || string.IsNullOrEmpty(select))
                return string.Empty;

            var applyItemDataXml = string.Format(CultureInfo.InvariantCulture, "<Item type='{0}' action='get' id='{1}' select='{2}' />", SecurityElement.Escape(type), SecurityElement.Escape(id), SecurityElement.Escape(select));
            var getItemResult = XML.CreateNewXMLDocument();
            var applyItemData = XML.CreateNewXMLDocument();

            applyItemData.LoadXml(applyItemDataXml);
            try
            {
                CallContext.ApplyItem.ApplyItemInternal(applyItemData, getItemResult);
                if (XML.HasAnyFault(getItemResult) == false)
                {
                    var requestItem = CallContext.XML.GetNotNullRequestItem(getItemResult);
                    return CallContext.XML.GetItemProperty(requestItem, select);
                }
            }
            catch (ItemTypeNotFoundException)
            {
                return string.Empty;
            }
            return string.Empty;
        }
    }
}
