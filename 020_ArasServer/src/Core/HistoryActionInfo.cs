/*
 * Caches a History Action item's comment text and reports its own id as the cache dependency. The
 * row is loaded through the generic DB item lookup, using the History Action ItemType taken from
 * the metadata cache.
 */
using System;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class HistoryActionInfo : Aras.IOME.ICacheable
    {
        private string _id;
        private string _comment_text;

        private HistoryActionInfo(IInnovatorDataSet rs)
        {
            _id = Conversions.ToString(rs["id", ""]);
            _comment_text = Conversions.ToString(rs["comment_text", ""]);
        }

        internal string CommentText
        {
            get
            {
                return _comment_text; 
            }
        }

        internal static HistoryActionInfo Create(CallContext cco, string id, IInnovatorDatabase connection)
        {
            ItemTypeInfo itemTypeInfo = cco.Cache.GetItemTypeFromCache(CriteriaType.ItemTypeName, "History Action");
            // Of the requested columns, the constructor reads back only id and comment_text, and
            // both fall back to an empty string.
            InnovatorDataSet row = DB.GetItemInfoFromDatabase(connection, cco.ErrorLookup, itemTypeInfo, new string[] { "id", "name", "comment_text", "is_internal" }, new Aras.Server.Core.ItemCriteria(cco.ErrorLookup, "id", new string[] { id }));
            return new HistoryActionInfo(row);
        }

        public string[] GetGuidsItemDependsOn()
        {
            return new string[] { _id };
        }
    }
}
