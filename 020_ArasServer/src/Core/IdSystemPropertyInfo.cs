/*
 * Handles the id system property in SQL generation. The id lives on the current table, so no
 * foreign join is added. Read permission is computed inline from the item's permission_id. When
 * the data-source item type has permissions that allow can-get, an extra select column reports 9
 * for rows holding one of them. Other rows fall back to the discovery clause. With no such
 * permissions, the base check is used unchanged.
 */
using Aras.Server.Core.ObjectModel;
using System;
using System.Collections.Generic;


namespace Aras.Server.Core
{
    [Serializable()]
    internal class IdSystemPropertyInfo : ItemPropertyInfo
    {
        internal IdSystemPropertyInfo(IInnovatorDataSet rs) : base(rs) { }

        /// <summary>
        /// Returns the current table name unchanged, so no join is added for this column.
        /// </summary>
        protected override String JoinToForeignTableIfNecessary(
          String currentTableName, String dataSourceTableName,
          QueryDataInfo queryDataInfo, Func<String, String> extraJoinClauseFunc
        )
        {
            return currentTableName;
        }

        protected override void AddPermissionsCheck(
          String currentTableName, String columnAlias, String dataSourceTableAlias,
          QueryDataInfo queryDataInfo, ICache cache,
          IDatabase db, IErrorLookup errorLookup
        )
        {
            // Permissions come from the data-source item type of this property, not from the item
            // type being queried.
            ItemTypeInfo itemTypeInfo = GetDataSourceItemType(cache);
            PermissionsList permissions =
              cache.GetAllowedPermissionsListFromCache(itemTypeInfo.Id);
            // Ids of the permissions that grant can-get. An empty result selects the base path
            // below.
            IList<String> idsHavingCanGetPermission =
              permissions.GetAllowingCanGet();

            if (idsHavingCanGetPermission.Count > 0)
            {
                ItemCriteria idHavingCanGetPermissionCriteria =
                  new ItemCriteria(
                    errorLookup, currentTableName + ".permission_id",
                    idsHavingCanGetPermission
                  );
                // The parameter name includes the column alias so each checked column gets its own
                // parameter. For example, alias "x" gives "@perms_having_can_get_x".
                idHavingCanGetPermissionCriteria.ParamName =
                  "@perms_having_can_get_" + columnAlias;
                // The criteria is registered as a command parameter so its SqlClause refers to
                // values bound at execution.
                queryDataInfo.DbCommandParameters.Add(
                  idHavingCanGetPermissionCriteria
                );

                // Builds a column that is 9 when the row's permission_id is in the can-get list,
                // and otherwise the discovery clause for the data-source table.
                queryDataInfo.SelectList.Add(
                  GetAliasForPermissionColumn(columnAlias) + " = CASE\r\n" +
                  "\t\tWHEN " + idHavingCanGetPermissionCriteria.SqlClause + " " +
                  "THEN 9" +
                  "\r\n\t\tELSE " + GetDiscoverPermissionsSqlClause(
                    cache, db.InnDatabase, queryDataInfo, dataSourceTableAlias
                  ) +
                  "\r\n END"
                );
            }
            else
            {
                base.AddPermissionsCheck(
                  currentTableName, columnAlias, dataSourceTableAlias,
                  queryDataInfo, cache, db, errorLookup
                );
            }
        }
    }
}
