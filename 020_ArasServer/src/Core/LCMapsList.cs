/*
 * Builds the list of life cycle maps linked to one item type. It selects every RELATED_ID from the
 * ItemType Life Cycle relationship table for the given source id and creates each map through
 * LCMapInfo.Create, which runs one more query per row. The cache dependency ids are the ids of the
 * listed maps, in query order.
 */
using System;
using System.Collections.Generic;
using Aras.IOME;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{	
    [Serializable]
    internal class LCMapsList : ICacheable
    {
        public LCMapInfo this[int index] => _list[index];

        internal int Count => _list.Count;
 
        /// <summary>
        /// The list starts with capacity 10 and grows as needed. An item type with no linked maps
        /// yields an empty list.
        /// </summary>
        private List<LCMapInfo> _list = new List<LCMapInfo>(10);

        internal LCMapsList(CallContext cco, string sourceId, InnovatorDatabase connection) 
        {
            var relationship_type = cco.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Name, "ItemType Life Cycle");
            string strSQL = "SELECT [RELATED_ID] FROM " + connection.GetTableName(relationship_type) + " WHERE [SOURCE_ID] = @source_id";
            
            var sqlParam = new InnovatorDBCommandParameterCollection();
            sqlParam.Add("@source_id", InnovatorDataType.item_, sourceId);

            IInnovatorDataSet dsItem = connection.ExecuteSelectCommand(strSQL, sqlParam);

            while(!dsItem.Eof)
            {
                _list.Add(LCMapInfo.Create(cco, Conversions.ToString(dsItem["related_id"]), connection));

                dsItem.MoveNext();
            }
        }

        public string[] GetGuidsItemDependsOn()
        {
            var guids = new string[_list.Count];
            // Each position copies the id of the map at the same index, so the result has exactly
            // Count entries.
            for (var i = 0; i <= _list.Count - 1; i++)
            {
                guids[i] = _list[i].Id;
            }
            return guids;
        }
    }	
}
