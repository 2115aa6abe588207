/*
 * Splits items into groups that share feed settings. Each item whose config id has a
 * DiscussionDefinition gets its own individual group, which carries that definition's Feed nodes.
 * The remaining items are grouped by item type id and classification, with one entry per config
 * id. Groups come back in the order they were created, so the individual groups come first.
 */
using System;
using System.Globalization;
using System.Security;
using System.Xml;
using System.Linq;
using System.Collections.Generic;
using Aras.Server.Core;

namespace Aras.Server.SSVC
{
    class ItemsGroupHelper
    {
        internal static List<AggregationItemsGroup> GetItemsGroups(CallContext callContext, XmlNodeList items)
        {
            // Holds one pending entry per input item. Entries matched to a definition are removed,
            // so the second pass sees only the rest.
            var aggrItems = new List<SingleItem>();
            var itemsGroups = new List<AggregationItemsGroup>();
            foreach (XmlNode item in items)
            {
                var itemType = callContext.XML.GetItemProperty(item, "itemtype");
                var itemConfigId = callContext.XML.GetItemProperty(item, "config_id");
                aggrItems.Add(new SingleItem { ConfigId = itemConfigId, Item = item, ItemTypeId = itemType });
            }
            // All config ids go into one query as a quoted, escaped, comma-separated list, such as
            // 'A1','B2'. If the query faults, every item falls through to grouping by type.
            var aggregationFeedsResult =
                FeedTypeHelper.GetFeedsFromItems
                (callContext,
                    string.Join(",", aggrItems.Select(x => "'" + SecurityElement.Escape(x.ConfigId) + "'")));
            if (!XML.HasAnyFault(aggregationFeedsResult))
            {
                var itemsFeeds = aggregationFeedsResult.SelectNodes(@"/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
                foreach (XmlNode itemsFeed in itemsFeeds)
                {
                    var itemConfigId = callContext.XML.GetItemProperty(itemsFeed, "item_config_id");
                    // The path is relative, so it searches only this definition, not the whole
                    // document.
                    var feedsNodes = itemsFeed.SelectNodes(@"Relationships/Item[@type='Feed']");
                    // Links the definition back to the first pending entry with the same config
                    // id.
                    var singleItem = aggrItems.FirstOrDefault(x => x.ConfigId == itemConfigId);
                    itemsGroups.Add
                        (new AggregationItemsGroup
                             {
                                 groupFeeds = feedsNodes,
                                 IsIndividual = true,
                                 itemsList =
                                     {
                                         {itemConfigId, singleItem.Item}
                                     }
                                 ,
                                 ItemTypeId = singleItem.ItemTypeId
                             });
                    aggrItems.Remove(singleItem);
                }
            }
            // Each leftover item joins the first group with the same type id and classification.
            // If there is no such group, or that group is individual, a new shared group is
            // started.
            foreach (var singleItem in aggrItems)
            {
                var item = singleItem.Item;
                var classification = callContext.XML.GetItemProperty(item, "classification");
                var itemGeneration = Convert.ToInt32(callContext.XML.GetItemProperty(item, "generation"), CultureInfo.InvariantCulture);
                var itemsGroup =
                    itemsGroups.FirstOrDefault
                    (x => x.ItemTypeId == singleItem.ItemTypeId && x.Classification == classification);

                if (itemsGroup == null || itemsGroup.IsIndividual) {
                    itemsGroups.Add(new AggregationItemsGroup {
                        ItemTypeId = singleItem.ItemTypeId,
                        itemsList = { { singleItem.ConfigId, item } },
                        IsIndividual = false,
                        Classification = classification
                    });
                } else if (!itemsGroup.IsIndividual) {
                    // A shared group keeps one item per config id, the one with the higher
                    // generation. For example, with generation 2 and then generation 3 for the
                    // same config id, the second replaces the first. An equal or lower generation
                    // is ignored.
                    if (!itemsGroup.itemsList.ContainsKey(singleItem.ConfigId)) {
                        itemsGroup.itemsList.Add(singleItem.ConfigId, item);
                    } else if (itemGeneration > Convert.ToInt32(callContext.XML.GetItemProperty(itemsGroup.itemsList[singleItem.ConfigId], "generation"), CultureInfo.InvariantCulture)) {
                        itemsGroup.itemsList[singleItem.ConfigId] = item;
                    }
                }
            }
            return itemsGroups;
        }
    }
}
