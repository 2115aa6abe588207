/*
 * Builds the list of items for a discussion or board feed. Execute resolves the feed's reference
 * in one of two ways: it runs the reference as an AML query after filling in values from the
 * current item, or it passes it to HandleReference. It can then narrow the result to one
 * polysource item type and, for board feeds, keep only items whose type has SSVC enabled. The
 * remaining items are copied into a fresh response document. GetFileSelectors reads the file
 * selector entries attached to a feed. A fault from the type lookup or the AML query is returned
 * instead of a result.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Security;
using System.Xml;
using System.Text.RegularExpressions;
using Aras.Server.Core;

namespace Aras.Server.SSVC
{
    internal class BoardFeed
    {
        internal static XmlDocument Execute(CallContext callContext, XmlNode feed, XmlNode item, bool isDiscussionFeed)
        {

            XmlDocument result = XML.CreateNewXMLDocument();
            // A reference of "this", in any letter case, means the feed lists the current item
            // itself. This flag also skips the per-type SSVC check below.
            var reference = callContext.XML.GetItemProperty(feed, "reference");
            bool isReferenceThis = String.Compare(reference, "this", StringComparison.OrdinalIgnoreCase) == 0;
            var sourceType = callContext.XML.GetItemProperty(feed, "polysource_type_name");
            var polysourceTypeId = string.Empty;

            // When a polysource type name is set, its ItemType id is looked up so that items can
            // later be filtered by their itemtype property. The name is escaped before it goes
            // into the query.
            if (!string.IsNullOrEmpty(sourceType)) {
                var query = "<Item type='ItemType' action='get' select='id'><name>" + SecurityElement.Escape(sourceType) + "</name></Item>";

                var response = XML.CreateNewXMLDocument();
                var queryDocument = XML.CreateNewXMLDocument();
                queryDocument.LoadXml(query);

                callContext.GetItem.GetItemInternal(queryDocument, response);
                if (XML.HasAnyFault(response)) {
                    return response;
                }

                var typeIdNode = response.SelectSingleNode(@"/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
                if (typeIdNode != null) {
                    polysourceTypeId = callContext.XML.GetItemProperty(typeIdNode, "id");
                }
            }

            IEnumerable<XmlNode> itemsByReference;
            // A reference that contains "<Item" is treated as an AML query. Any other reference
            // goes through HandleReference.
            if (Regex.IsMatch(reference, @"(?:<Item)")) {
                var aqlNode = XML.CreateNewXMLDocument();
                var propNames = new List<string>();
                // Collects placeholder tokens that run from a '$' to the nearest '}'. For example,
                // a reference holding ${name} and ${x@state} gives both tokens.
                var propNode = Regex.Match(reference, @"(?=\$).*?(?<=\})");
                for (; propNode.Success; propNode = propNode.NextMatch()) {
                    propNames.Add(propNode.Value);
                }
                foreach (var prop in propNames) {
                    // Tokens with '@' use the name after the '@', and other tokens use the text
                    // inside the braces. So ${x@state} is replaced by the escaped value of the
                    // item's state attribute.
                    reference = EditReference(item, reference, prop, !prop.Contains('@') ? @"(?<=\{).*(?=\})" : @"(?<=\@).*(?=\})");
                }

                aqlNode.LoadXml(reference);
                callContext.ApplyItem.ApplyItemInternal(aqlNode, result);
                if (XML.HasAnyFault(result)) {
                    return result;
                }
                // Keeps only result items that are not nested under a Relationships element. The
                // node list stays bound to the query response, so replacing result next still
                // leaves these nodes usable and gives a clean output document.
                itemsByReference = result.GetElementsByTagName("Item").Cast<XmlNode>().Where(node => String.CompareOrdinal(node.ParentNode.Name, "Relationships") != 0);
                result = XML.CreateNewXMLDocument();
            }
            else {
                itemsByReference = HandleReference(callContext, item, reference, isReferenceThis);
            }
            // If HandleReference returns null, the empty document created at the start is
            // returned.
            if (itemsByReference != null) {
                // The append below expects a Result element under the SOAP Envelope and Body of
                // this document.
                CCProxy.MakeBordersInternal(result);

                // Keeps only items whose itemtype property equals the looked-up type id. The list
                // stays unfiltered when no type id was found.
                if (!string.IsNullOrEmpty(polysourceTypeId)) 
                    itemsByReference = itemsByReference.Where(node => string.CompareOrdinal(callContext.XML.GetItemProperty(node, "itemtype"), polysourceTypeId) == 0).Select(node => node); ;
                
                // Discussion feeds and "this" references accept every item. For board feeds,
                // useSSVC is worked out again for each item from a type name and the item's
                // config_id. The type name is the polysource type name if set, otherwise the
                // item's own type attribute.
                var useSSVC = isDiscussionFeed;
                foreach (XmlElement node in itemsByReference) {
                    if (!isDiscussionFeed && !isReferenceThis) {
                        var ssvcManager = new SSVCManager(callContext);
                        string typeName;
                        if (!string.IsNullOrEmpty(sourceType)) {
                            typeName = sourceType;
                        }
                        else {
                            typeName = node.GetAttribute("type");
                        }
                        useSSVC = ssvcManager.IsSSVCEnabled(typeName, callContext.XML.GetItemProperty(node, "config_id"));
                    }
                    if (useSSVC || isReferenceThis) {
                        // Items marked discover_only="1" are left out. Accepted items are imported
                        // deeply, because a node from another document cannot be appended
                        // directly.
                        if (string.CompareOrdinal(node.GetAttribute("discover_only"), "1") != 0) {
                            var importNode = result.ImportNode(node, true);
                            result.DocumentElement.SelectSingleNode(@"/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result").AppendChild(importNode);
                        }
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// A null depth fails the depth &gt;= 0 test, so it gives an empty collection unless
        /// ignoreDepth is true. A feed whose type is "Feed" reads FileSelector items, and any other
        /// type reads FileSelectorTemplate items. The '//' path is searched from the root of the
        /// feed's document.
        /// </summary>
        internal static Collection<FileselectorItem> GetFileSelectors
            (CallContext callContext, int? depth, bool ignoreDepth, XmlNode feed)
        {
            var resultCollection = new Collection<FileselectorItem>();
            if (depth >= 0 || ignoreDepth) {
                var fileSelectors = feed.SelectNodes("//Item/Relationships/Item[@type='FileSelector" + (((XmlElement)feed).GetAttribute("type") != "Feed" ? "Template" : "") + "']");
                foreach (XmlNode fileSelectorTemplate in fileSelectors) {
                    resultCollection.Add
                        (new FileselectorItem {
                            FileSelectorId = callContext.XML.GetItemProperty(fileSelectorTemplate, "id"),
                            FileSelectorType = ((XmlElement)fileSelectorTemplate).GetAttribute("type")
                        });
                }
            }
            return resultCollection;
        }
        /// <summary>
        /// For "this", returns a one-item list holding the current item. Otherwise it asks
        /// SSVCManager for the items the reference points to, using the item's type and id. A null
        /// from that lookup is returned as null.
        /// </summary>
        private static IEnumerable<XmlNode> HandleReference(CallContext callContext, XmlNode item, string reference, bool isReferenceThis)
        {
            List<XmlNode> itemsByReference;
            if (isReferenceThis) {
                itemsByReference = new List<XmlNode> {item};
            }
            else {
                var typeName = ((XmlElement) item).GetAttribute("type");
                var itemId = callContext.XML.GetItemProperty(item, "id");
                var referencedItems = SSVCManager.GetItemsByReference(callContext, reference, typeName, itemId, true);
                itemsByReference =
                    referencedItems == null ? null : referencedItems.Cast<XmlNode>().ToList();
            }
            return itemsByReference;
        }
        /// <summary>
        /// Replaces every occurrence of one placeholder token with the escaped value of the item
        /// attribute that the pattern selects. A missing attribute is treated as an empty string.
        /// </summary>
        private static string EditReference(XmlNode item, string reference, string prop, string match)
        {
            var propName = Regex.Match(prop, match);
            var propValue = ((XmlElement) item).GetAttribute(propName.Value);
            if (propValue == null) {
                propValue = "";
            }
            var matchPropValue = SecurityElement.Escape(propValue);
            reference = reference.Replace(prop, matchPropValue);
            return reference;
        }
    }
}
