/*
 * Loads the relationship items named in a request, then asks SSVCManager.GetItemsForAggregation
 * which items belong in an aggregation, with optional file and item selection depths. Main first
 * calls GetAllItemsByIds to fetch each related item with a fixed select list. If that fetch
 * faults, the fault document is copied to the output and the SSVC step never runs. Otherwise the
 * fetched Item nodes and the parsed depths go to the manager, and its result replaces the output.
 */
#pragma warning disable 1591

using System;
using System.Globalization;
using System.Security;
using System.Web;
using System.Xml;
using Aras.VisualBasic.CompilerServices;
using SSVCManager = Aras.Server.SSVC.SSVCManager;

namespace Aras.Server.Core
{
    internal class GetItemsForAggregation : CCProxy, IInternalMethod
    {
        internal GetItemsForAggregation(CallContext callContext) : base(callContext)
        {
        }

        void IInternalMethod.Main(XmlDocument inDom, XmlDocument outDom, object eventData)
        {
            var loadLatestResult = GetAllItemsByIds(inDom);
            if (XML.HasAnyFault(loadLatestResult))
            {
                outDom.RemoveAll();
                XML.ImportNode(loadLatestResult.DocumentElement, outDom, outDom);
                return;
            }

            var fileSelectionDepthArg = CCO.XML.GetItemProperty(inDom, "file_selection_depth");
            var itemSelectionDepthArg = CCO.XML.GetItemProperty(inDom, "item_selection_depth");

            // Null means the depth was not sent; a missing or empty property leaves it null, not
            // zero.
            int? fileSelectionDepth = null;
            int? itemSelectionDepth = null;
            if (!String.IsNullOrEmpty(fileSelectionDepthArg))
                fileSelectionDepth = Conversions.ToInteger(fileSelectionDepthArg);
            if (!String.IsNullOrEmpty(itemSelectionDepthArg))
                itemSelectionDepth = Conversions.ToInteger(itemSelectionDepthArg);

            var ssvcManager = new SSVCManager(CCO);
            // The path matches Result/Item under Envelope and Body whether they carry the SOAP
            // envelope namespace or no namespace.
            var result = ssvcManager.GetItemsForAggregation(loadLatestResult.SelectNodes("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item"), fileSelectionDepth, itemSelectionDepth);

            outDom.RemoveAll();
            XML.ImportNode(result.DocumentElement, outDom, outDom);
        }

        private XmlDocument GetAllItemsByIds(XmlDocument inDom)
        {
            var amlDoc = CreateXMLDocument();
            var resultDoc = XML.CreateNewXMLDocument();
            var aml = "";
            // Relationships directly under a root Item are preferred; only when there are none
            // does the search widen to every Item's relationships in the document.
            var childrenNodes = inDom.SelectNodes("Item/Relationships/Item");

            if (childrenNodes.Count == 0)
                childrenNodes = inDom.SelectNodes("//Item/Relationships/Item");

            foreach (XmlElement childNode in childrenNodes)
            {
                var id = childNode.GetAttribute("id");

                // An id attribute wins; the id property element is the fallback.
                if (string.IsNullOrEmpty(id))
                    id = CCO.XML.GetItemProperty(childNode, "id");

                // Each child adds one escaped get, so N children give N Item elements in a single
                // AML batch; with no children the batch is an empty AML element.
                aml += string.Format(CultureInfo.InvariantCulture, "<Item action='get' type='{0}' select='config_id,generation,id,type,classification,keyed_name'><id condition='in'>{1}</id></Item>", SecurityElement.Escape(childNode.GetAttribute("type")), SecurityElement.Escape(id));
            }

            amlDoc.LoadXml("<AML>" + aml + "</AML>");
            CCO.Utilities.ApplyAML(amlDoc, resultDoc);

            return resultDoc;
        }
    }
}
