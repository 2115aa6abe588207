/*
 * Builds and runs the queries that fetch feed definitions. GetFeedTemplatesFromItems finds the one
 * best-matching DiscussionTemplate for an item's type and classification and returns its
 * FeedTemplate nodes. GetFeedsFromItems fetches DiscussionDefinitions, with their Feed and
 * FileSelector relationships, for a list of config ids. Both methods fill a query template through
 * GetFeedsHelper.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security;
using System.Xml;
using Aras.Server.Core;

namespace Aras.Server.SSVC
{
    class FeedTypeHelper
    {
        internal static XmlNodeList GetFeedTemplatesFromItems(CallContext callContext, XmlNode item)
        {
            var classification = callContext.XML.GetItemProperty(item, "classification");
            var clsForReq = new List<string>();
            // Expands a classification path into all its prefixes, so "A/B/C" gives "A", "A/B" and
            // "A/B/C". Each new entry extends the previous one, found through i. An empty
            // classification leaves the list empty.
            if (!string.IsNullOrEmpty(classification)) {
            int i = 0;
            foreach (var s in classification.Split('/')) {
                if (clsForReq.Any()) {
                    clsForReq.Add(clsForReq[i - 1] + "/" + s);
                } else {
                    clsForReq.Add(s);
                }
                i++;
            }                
            }	
            
            // Each prefix becomes an escaped class_path element inside the <or>, next to the null
            // condition. With no prefixes, only templates that have no class path can match.
            classification = clsForReq.Aggregate("", (current, clsForReq1) => current + ("<class_path>" + SecurityElement.Escape(clsForReq1) + "</class_path>"));
            // maxRecords='1' keeps a single template. In descending class_path order, a longer
            // prefix sorts before the shorter path it extends.
            var result = GetFeedsHelper(callContext,
                "<Item type='DiscussionTemplate' select='id' action='get' orderBy='class_path desc' maxRecords='1'><source_id>{0}</source_id><or><class_path condition='is'>null</class_path>{1}</or>" +
                "<Relationships><Item type='FeedTemplate' select='reference, feed_type, source_id, polysource_type_name' action='get'><Relationships><Item type='FileSelectorTemplate' select='reference' action='get' /></Relationships></Item></Relationships></Item>",
                SecurityElement.Escape(callContext.XML.GetItemProperty(item, "itemtype")),
                classification);
            return result.SelectNodes(@"/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item/Relationships/Item[@type='FeedTemplate']");
        }

        /// <summary>
        /// ids is inserted without escaping into the 'in' condition. Callers therefore pass a list
        /// of config ids that is already quoted, escaped and comma-separated.
        /// </summary>
        internal static XmlDocument GetFeedsFromItems(CallContext callContext, string ids)
        {
            return GetFeedsHelper(callContext,
                "<Item type='DiscussionDefinition' select='item_config_id' action='get'><item_config_id condition='in'>{0}</item_config_id>" +
                "<Relationships><Item type='Feed' select='reference, feed_type, source_id, polysource_type_name' action='get'><Relationships><Item type='FileSelector' select='reference' action='get' /></Relationships></Item></Relationships></Item>", ids);
        }

        private static XmlDocument GetFeedsHelper(CallContext callContext, string template, string ids, string classification = "")
        {
            var result = XML.CreateNewXMLDocument();
            // Puts ids in place of {0} and classification in place of {1}. A template with only
            // {0} ignores the classification. The response is returned without checking it for a
            // fault.
            var feedTemplateQuery = string.Format(CultureInfo.InvariantCulture, template, ids, classification);
            var queryDocument = XML.CreateNewXMLDocument(feedTemplateQuery);
            callContext.GetItem.GetItemInternal(queryDocument, result);
            return result;
        }
    }
}
