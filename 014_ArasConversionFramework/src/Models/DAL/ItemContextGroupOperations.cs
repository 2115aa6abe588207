using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Globalization;

namespace Aras.ConversionFramework.Models.DAL
{
    /// <summary>
    /// The ItemContextGroupOperations describes methods that help to apply actions on most groups of ItemContext instances in very optimized query.
    /// </summary>
    static class ItemContextGroupOperations
    {
        /// <summary>
        /// Perform unlock aml without sending an AML request to server for each item in collection. 
        /// </summary>
        public static void Unlock<TSource>(this IEnumerable<TSource> items) where TSource : ItemContext
        {
            // All items are sent in a single AML request, with one unlock element per distinct
            // Type, rather than one request per item.
            items.GroupByTypeAndCallAction(UnlockImpl);
        }

        /// <summary>
        /// Perform lock aml without sending an AML request to server for each item in collection. 
        /// </summary>
        public static void Lock<TSource>(this IEnumerable<TSource> items) where TSource : ItemContext
        {
           items.GroupByTypeAndCallAction(LockImpl);
        }

        /// <summary>
        /// Builds an unlock aml query.
        /// </summary>
        private static void UnlockImpl<TSource>(this IEnumerable<TSource> items, StringBuilder amlQueryBuilder) where TSource : ItemContext
        {
            // Only reached through GroupByTypeAndCallAction, which skips empty groups, so this
            // guard is a fallback.
            if (items.Count() == 0) return;
            // Ids are joined with commas into one idlist, so three items of one type give
            // idlist='a,b,c'.
            var ids = items.Select(item => item.ID).ToArray();
            // All items here share one Type because the caller groups by Type, so the first item
            // stands for the whole group.
            var itemInstance = items.First();
            amlQueryBuilder.AppendFormat(
                CultureInfo.InvariantCulture, 
                "<Item type='{0}' idlist='{1}' action='unlock'/>",
                itemInstance.Type,
                String.Join(",", ids)
            );
        }

        /// <summary>
        /// Builds an lock aml query.
        /// </summary>
        private static void LockImpl<TSource>(this IEnumerable<TSource> items , StringBuilder amlQueryBuilder) where TSource : ItemContext
        {
            // Mirrors UnlockImpl; only the action attribute differs.
            if (items.Count() == 0) return;
            var ids = items.Select(item => item.ID).ToArray();
            var itemInstance = items.First();
            amlQueryBuilder.AppendFormat(
                CultureInfo.InvariantCulture,
                "<Item type='{0}' idlist='{1}' action='lock'/>",
                itemInstance.Type,
                String.Join(",", ids)
            );
        }

        /// <summary>
        /// Builds an aml query and execute it according to groupped sequence of items.
        /// </summary>
        private static void GroupByTypeAndCallAction<TSource>(this IEnumerable<TSource> items, Action<IEnumerable<TSource>, StringBuilder> operationAction) where TSource : ItemContext
        {
            // An empty sequence sends no request at all, and First() below would throw without
            // this check.
            if (items.Count() == 0) return;
            // The connection of the first item is used for every group, so all items are expected
            // to come from the same server session.
            var innovator = items.First().Item.getInnovator();

            // One group per distinct Type, because a single AML element carries one type together
            // with its idlist.
            var groupedItems = items
                .GroupBy(item => item.Type)
                .Select(itemGroup => itemGroup);

            var amlQueryBuilder = new StringBuilder();
            amlQueryBuilder.Append("<AML>");
            foreach (var itemGroup in groupedItems)
            {
                if (itemGroup.Count() != 0)
                {
                    operationAction(itemGroup, amlQueryBuilder);
                }
            }
            amlQueryBuilder.Append("</AML>");

            // Every group goes in one AML envelope, so one server round trip serves the whole
            // collection.
            var resultItem = innovator.applyAML(amlQueryBuilder.ToString());
            // A failed result is reported through AssertItem after the request has already been
            // applied to every group.
            ItemContext.AssertItem(resultItem);
        }
    }
}
