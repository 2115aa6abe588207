/*
 * Gathers the related items, an optional message filter, a sort order and an all-generations
 * switch from a request. It passes them to SSVCManager.GetMessagesForItems, and the result
 * replaces the output. GetRequestItem runs first because the helper XPaths start at the document
 * root.
 */
using Aras.Server.SSVC;
using Aras.VisualBasic.CompilerServices;
using System;
using System.Web;
using System.Xml;

namespace Aras.Server.Core
{
    internal class GetMessagesForItems : CCProxy, IInternalMethod
    {
        internal GetMessagesForItems(CallContext callContext) : base(callContext) { }

        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var item = GetRequestItem(inDom);
            var itemsToProcess = GetItemsToProcess(item);
            var messageFilter = GetFilterValue(item);
            var allGenerations = GetAllGenerationsValue(item);

            // Without an orderBy attribute on the root, messages sort by created_on_tick
            // descending.
            var orderBy = inDom.DocumentElement.Attributes["orderBy"] == null
                ? "created_on_tick desc"
                : inDom.DocumentElement.Attributes["orderBy"].Value;

            var ssvcManager = new SSVCManager(CCO);
            var result = ssvcManager.GetMessagesForItems(itemsToProcess, messageFilter, orderBy, allGenerations);

            outDom.RemoveAll();
            XML.ImportNode(result.DocumentElement, outDom, outDom);
        }

        private XmlElement GetRequestItem(XmlDocument document)
        {
            // The helper queries use absolute paths beginning with /Item, which resolve from the
            // owning document's root. When the request is wrapped in another element, copying the
            // request item into a fresh document makes it that root.
            if (!string.Equals(document.DocumentElement.Name, "Item"))
            {
                var documentCopy = XML.CreateNewXMLDocument();
                XML.ImportNode(CallContext.XML.GetNotNullRequestItem(document), documentCopy, documentCopy);
                return CallContext.XML.GetNotNullRequestItem(documentCopy);
            }
            return CallContext.XML.GetNotNullRequestItem(document);
        }

        private static XmlNodeList GetItemsToProcess(XmlElement item)
        {
            return item.SelectNodes("/Item/Relationships/Item");
        }

        private static XmlElement GetFilterValue(XmlElement item)
        {
            // Only the first Item under filter is used; with no filter the result is null.
            var filter = item.SelectSingleNode("/Item/filter/Item");
            if (filter != null)
                return (XmlElement)filter;
            return null;
        }

        private bool GetAllGenerationsValue(XmlElement item)
        {
            // Stays false when all_generations is absent or empty.
            var allGenerations = false;
            var allGenerationsVal = CCO.XML.GetItemProperty(item, "all_generations");
            if (!String.IsNullOrEmpty(allGenerationsVal))
                allGenerations = Conversions.ToBoolean(allGenerationsVal);
            return allGenerations;
        }
    }
}
