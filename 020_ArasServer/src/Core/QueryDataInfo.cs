/*
 * Holds the state for a permission-filtered item query. It keeps the SELECT list, FROM text,
 * foreign-key table counts, WHERE conditions, and the can_get and show-permissions clause lists.
 * It also keeps the command parameter collection that those clauses refer to. The constructor
 * pre-registers the standard permission parameters under generated unique names. It also records,
 * per item property with no data source, which target item types actually occur in the table.
 * Callers fill the clause lists and then ask for a count query that sums rows passing either
 * permission filter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    class QueryDataInfo
    {
        internal string DbParamNmCanGet;
        internal string DbParamNmCanDiscover;
        internal string DbParamNmCurIdentityList;
        internal string DbParamNmIpAddr;
        internal string DbParamNmCurUserId;
        internal string DbParamNmShowPermissionsWarning;

        /// <summary>
        /// Shared parameter collection; every DbParamNm field names a parameter already added here,
        /// so SQL built with these names runs only with this collection.
        /// </summary>
        internal InnovatorDBCommandParameterCollection DbCommandParameters = new InnovatorDBCommandParameterCollection();

        internal List<string> SelectList = new List<string>();
        private StringBuilder _fromTables = new StringBuilder();
        internal StringBuilder FromTables
        {
            get
            {
                return _fromTables;
            }
        }
        private Dictionary<string, int> _fkTables = new Dictionary<string, int>();
        internal Dictionary<string, int> FkTables
        {
            get
            {
                return _fkTables;
            }
        }
        internal List<string> WhereConditions = new List<string>();
        /// <summary>
        /// Joined with AND in GetSqlForCount; an empty list yields no permission WHERE.
        /// </summary>
        internal List<string> CanGetCheckClause = new List<string>(1024);
        internal List<string> ShowPermissionsCheckClause = new List<string>(1024);

        private ICache _cache;
        private IInnovatorDatabase _innovatorDatabase;
        private ItemTypeInfo _itemType;
        internal string OrderBy;

        /// <summary>
        /// Maps each non-system item property without a data source to the distinct target type ids
        /// found in its _type_id column, or null if none were found.
        /// </summary>
        internal Dictionary<string, List<string>> InformationAboutItemPropsWithEmptyDataSource;

        internal QueryDataInfo(ICache cache, IVariables variables, InnovatorDatabase innovatorDatabase, ItemTypeInfo itemType, IList<GetItemProxy.SelectedColumnInfo> allColumnsInfo)
        {
            _cache = cache;
            _innovatorDatabase = innovatorDatabase;
            _itemType = itemType;
            // Each name is generated against the collection and the parameter is added right away,
            // so the next request sees it; this keeps the two "perm_tp" names distinct.
            DbParamNmCanGet = innovatorDatabase.GetUniqueParameterName("$t", "perm_tp", DbCommandParameters);
            DbCommandParameters.Add(DbParamNmCanGet, InnovatorDataType.string_, "can_get");

            DbParamNmCanDiscover = innovatorDatabase.GetUniqueParameterName("$t", "perm_tp", DbCommandParameters);
            DbCommandParameters.Add(DbParamNmCanDiscover, InnovatorDataType.string_, "can_discover");

            DbParamNmCurIdentityList = innovatorDatabase.GetUniqueParameterName("$t", "iden_list", DbCommandParameters);
            // The current user's identities are bound as one comma-joined text value.
            DbCommandParameters.Add(DbParamNmCurIdentityList, InnovatorDataType.text_, string.Join(",", Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList));

            DbParamNmIpAddr = innovatorDatabase.GetUniqueParameterName("$t", "ip_addr", DbCommandParameters);
            DbCommandParameters.Add(DbParamNmIpAddr, InnovatorDataType.string_, variables.GetUserIPAddr());

            DbParamNmCurUserId = innovatorDatabase.GetUniqueParameterName("$t", "cur_user_id", DbCommandParameters);
            DbCommandParameters.Add(DbParamNmCurUserId, InnovatorDataType.item_, variables.GetUserID());
            
            DbParamNmShowPermissionsWarning = innovatorDatabase.GetUniqueParameterName("$t", "pwarn", DbCommandParameters);
            DbCommandParameters.Add(DbParamNmShowPermissionsWarning, InnovatorDataType.string_).Value = "show_permissions_warning";

            Permissions.AddCreatorManagerOwnerIdsIfNeed(DbCommandParameters);

            // Runs only after the parameters are set up; it may execute its own query, which uses
            // no parameters.
            InformationAboutItemPropsWithEmptyDataSource = GetInformationAboutForPropertiesWithEmptyDataSource(allColumnsInfo);
        }

        /// <summary>
        /// For each qualifying property it selects the companion &lt;name&gt;_type_id column. One
        /// SELECT DISTINCT over the item type's table gathers the target type ids per property. For
        /// example, if rows hold T1, T2 and T1 for "owner_ref", the result maps owner_ref to [T1,
        /// T2].
        /// </summary>
        private Dictionary<string, List<string>> GetInformationAboutForPropertiesWithEmptyDataSource(IList<GetItemProxy.SelectedColumnInfo> allColumnsInfo)
        {
            List<string> fieldsSelectList = new List<string>();
            Dictionary<string, List<string>> result = new Dictionary<string, List<string>>(allColumnsInfo.Count);

            for (int i = 0; i <= allColumnsInfo.Count - 1; i += 1)
            {
                PropertyInfo property = allColumnsInfo[i].Prop;

                // Only item-typed, non-system properties with no fixed data source can point at
                // several item types, so only those need a type-id lookup.
                if (!property.Is_System && property.Data_type == InnovatorDataType.item_ && string.IsNullOrEmpty(property.Data_source))
                {
                    // The null value marks a property whose list is created lazily on the first
                    // non-empty type id.
                    result.Add(property.Name, null);
                    fieldsSelectList.Add(property.Name + "_type_id");
                }
            }

            if (result.Count > 0)
            {
                string sql = "SELECT DISTINCT " + string.Join(",\r\n", fieldsSelectList) + "\r\nFROM   " + _innovatorDatabase.GetTableName(_itemType);

                IInnovatorDataSet dataSet = _innovatorDatabase.ExecuteSelectCommand(sql, null);

                while (!dataSet.Eof)
                {
                    // Keys are copied to an array because entries are replaced inside the loop.
                    foreach (string propName in result.Keys.ToArray())
                    {
                        string destinationItemTypeId = Conversions.ToString(dataSet[propName + "_type_id", null]);

                        if (!string.IsNullOrEmpty(destinationItemTypeId))
                        {
                            List<string> propertyValueItemTypeIds = result[propName];
                            if (propertyValueItemTypeIds == null)
                            {
                                propertyValueItemTypeIds = new List<string>();
                                result[propName] = propertyValueItemTypeIds;
                            }

                            // The linear IndexOf keeps each type id once per property; the
                            // DISTINCT in the query removes duplicate rows, not duplicates within
                            // one column.
                            if (propertyValueItemTypeIds.IndexOf(destinationItemTypeId) == -1)
                                propertyValueItemTypeIds.Add(destinationItemTypeId);
                        }
                    }

                    dataSet.MoveNext();
                }
            }

            return result;
        }

        /// <summary>
        /// Counts matching rows without checking permissions per row. The inner query groups the
        /// filtered rows by permission, creator, owner, manager and team and counts each group. The
        /// outer query applies the chosen permission clause to those groups and sums their counts.
        /// Reusing the table name as the derived-table alias lets permission clauses written
        /// against the table name still resolve.
        /// </summary>
        private string GetSqlForCount(PermsType permissionType)
        {
            // Placeholders: {0} table, {1} item WHERE, {2} permission WHERE, {3} owner column, {4}
            // manager column, {5} optional join to the source table.
            const string SQLForCountWithPermissionsCheck = "SELECT SUM(cnt) \r\nFROM   (SELECT {0}.PERMISSION_ID, \r\n               {0}.CREATED_BY_ID, \r\n               {3}, \r\n               {4}, \r\n               {0}.TEAM_ID, \r\n               COUNT(*) cnt \r\n        FROM   {0} {5}\r\n        {1}\r\n        GROUP  BY {0}.PERMISSION_ID, \r\n                  {0}.CREATED_BY_ID, \r\n                  {3}, \r\n                  {4}, \r\n                  {0}.TEAM_ID) {0} {2}";
            string dbTableName = _innovatorDatabase.GetTableName(_itemType);

            string whereClause = "";
            if (WhereConditions.Count > 0)
                whereClause = " WHERE " + string.Join(" AND ", WhereConditions);

            string permissionsWhereClause = null;
            if (permissionType == PermsType.CanGet)
                permissionsWhereClause = string.Join(" AND ", CanGetCheckClause);
            else
                permissionsWhereClause = string.Join(" AND ", ShowPermissionsCheckClause);

            if (!string.IsNullOrEmpty(permissionsWhereClause))
                permissionsWhereClause = " WHERE " + permissionsWhereClause;

            string addInnerJoinSourceId = "";
            string ownedByFieldName = "OWNED_BY_ID";
            string managedByFieldName = "MANAGED_BY_ID";
            // For relationships that use source access, owner and manager are taken from the
            // parent table, joined on SOURCE_ID = id, so permissions follow the source item.
            if (_itemType.IsRelationshipAndUseSrcAccess)
            {
                RelationshipTypeInfo relTypeInfo = _cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.ItemTypeId, _itemType.Id);

                if (!string.IsNullOrEmpty(relTypeInfo.Parent_instance_data))
                {
                    string sourceInstanceDataTable = _innovatorDatabase.GetTableName(relTypeInfo.Parent_instance_data);

                    ownedByFieldName = sourceInstanceDataTable + "." + ownedByFieldName;
                    managedByFieldName = sourceInstanceDataTable + "." + managedByFieldName;
                    addInnerJoinSourceId = "       INNER JOIN " + sourceInstanceDataTable + "\r\n         ON " + dbTableName + ".SOURCE_ID = " + sourceInstanceDataTable + ".id \r\n";
                }
            }
            return string.Format(System.Globalization.CultureInfo.InvariantCulture, SQLForCountWithPermissionsCheck, dbTableName, whereClause, permissionsWhereClause, ownedByFieldName, managedByFieldName, addInnerJoinSourceId);
        }

        private enum PermsType : byte
        {
            CanGet = 0,
            ShowPermissionsWarning = 1,
        }

        internal string GetSqlForCountOfCanGetItems()
        {
            return GetSqlForCount(PermsType.CanGet);
        }
        internal string GetSqlForCountOfShowPermissionsItems()
        {
            return GetSqlForCount(PermsType.ShowPermissionsWarning);
        }
    }
}
