/*
 * Loads and caches the team identity rows of one team. A single parameterized query left-joins the
 * team table to the "Team Identity" table on source_id. This separates three cases: the team does
 * not exist (no rows), the team has no identities (one row with null identity columns), and the
 * team has identities (one row per identity). Each row becomes a TeamIdentityInfo in a fixed
 * array, optionally sorted by the item type's order-by columns.
 */
using Aras.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class TeamIdentitiesList : Aras.IOME.ICacheable
    {
        /// <summary>
        /// Leaves the list empty through the field initializer.
        /// </summary>
        internal TeamIdentitiesList()
        {
        }

        internal TeamIdentitiesList(CallContext cco, string sourceId)
        {
            ItemTypeInfo itemTypeInfo = cco.Cache.GetItemTypeFromCache(CriteriaType.Name, "Team Identity");
            InnovatorDatabase innovator = cco.DB.InnDatabase;

            string itemRelTableName = innovator.GetTableName(itemTypeInfo);
            // The LEFT JOIN keeps the team row even when it has no identities, so the two cases
            // can be told apart below.
            string ItemQuerySql = @"
SELECT t.[ID]  AS 'TEAM_ID', 
       " + itemRelTableName + @".[ID] AS 'TEAM_IDENTITY_ID', 
       " + itemRelTableName + @".[TEAM_ROLE], 
       " + itemRelTableName + @".[RELATED_ID] 
FROM   " + innovator.GetTableName("TEAM") + @" t 
       LEFT JOIN " + innovator.GetTableName(itemTypeInfo) + @"
         ON t.[ID] = " + itemRelTableName + @".[SOURCE_ID] 
WHERE t.[ID] = @id
";
            // ORDER BY is appended only when the item type defines sort columns. The SQL text
            // already ends with a line break, so the clause starts on a new line.
            IList<string> ColumnsToOrderBy = itemTypeInfo.GetListOfColumnsToOrderBy(cco.Cache);
            if (ColumnsToOrderBy.Count > 0)
            {
                ItemQuerySql += "ORDER BY " + string.Join(",", ColumnsToOrderBy);
            }
            var commandParameters = new InnovatorDBCommandParameterCollection();
            commandParameters.Add("@id", InnovatorDataType.item_, sourceId);
            var itemRecordset = innovator.ExecuteSelectCommand(ItemQuerySql, commandParameters);
            // No rows means no team with this id exists, which is reported as
            // ItemNotFoundException.
            if (itemRecordset.Eof)
            {
                throw ItemNotFoundException.Create(cco.ErrorLookup, new FailedItemDetails("Team", CriteriaType.ID, sourceId));
            }
            // A null identity id on the first row means the join found no identities, so the empty
            // array from the field initializer is kept.
            if (!itemRecordset.IsNull("TEAM_IDENTITY_ID"))
            {
                // The array is sized from the row count, and each row fills the slot matching its
                // position.
                _list = new TeamIdentityInfo[itemRecordset.RowsNumber];
            }
            else
            {
                return;
            }
            for (int i = 0; i <= (itemRecordset.RowsNumber - 1); i += 1)
            {
                _list[i] = new TeamIdentityInfo(Conversions.ToString(itemRecordset["TEAM_IDENTITY_ID", null]), Conversions.ToString(itemRecordset["TEAM_ROLE", null]), Conversions.ToString(itemRecordset["TEAM_ID", null]), Conversions.ToString(itemRecordset["RELATED_ID", null]));
                itemRecordset.MoveNext();
            }
        }

        public TeamIdentityInfo this[int index]
        {
            get { return _list[index]; }
        }

        /// <summary>
        /// Starts as an empty array so Count and the indexer work on instances that hold no
        /// identities.
        /// </summary>
        private TeamIdentityInfo[] _list = new TeamIdentityInfo[] { };

        internal int Count
        {
            get { return _list.Count(); }   
        }

        /// <summary>
        /// Concatenates each identity's strings in list order. Each identity contributes four, so
        /// two identities give eight entries and the list grows past its initial capacity.
        /// </summary>
        public string[] GetGuidsItemDependsOn()
        {
            var result = new List<string>(Count * 3);
            for (int i = 0; i <= _list.Length - 1; i += 1)
            {
                result.AddRange(this[i].GetGuidsItemDependsOn());
            }
            return result.ToArray();
        }
    }
}
