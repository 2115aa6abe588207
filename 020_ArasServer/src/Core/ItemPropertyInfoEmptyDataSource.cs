/*
 * Builds the SQL select columns for an item property whose data source is empty, so the referenced
 * item can belong to any of several item types. PopulateQueryDataInfo first lets the base class
 * add its part. For non-system properties it then builds a UNION ALL subquery over each candidate
 * item type's table with GetSelectSqlForEmptyDataSource and joins it in through
 * JoinToForeignTableIfNecessary. The keyed name, item type name and permission clauses then read
 * from that joined source. The candidate item type ids come from queryDataInfo, keyed by this
 * property's Name.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Aras.Server.Core
{
	[Serializable]
	internal class ItemPropertyInfoEmptyDataSource : ItemPropertyInfo
	{
		/// <summary>
		/// Column aliases emitted by every branch of the UNION ALL subquery; the join criteria and
		/// the item type name expression read them back by these names.
		/// </summary>
		private const string ItemTypeIdColumnAlias = "item_type_id";
		private const string ItemTypeNameColumnAlias = "item_type_name";

		internal ItemPropertyInfoEmptyDataSource(IInnovatorDataSet rs) : base(rs)
		{
		}

		protected internal override void PopulateQueryDataInfo(string currentTableName, string columnAlias, QueryDataInfo queryDataInfo, ICache cache, IDatabase db, IErrorLookup errorLookup)
		{
			base.PopulateQueryDataInfo(currentTableName, columnAlias, queryDataInfo, cache, db, errorLookup);

			string foreignJoinsString = "";

			string selectSqlEmptyDataSource;
			selectSqlEmptyDataSource = null;

			Func<string, string> getForeignTableCriteria = null;

			if (!Is_System)
			{
				// Join criteria matching the subquery row's item type id to the current table's
				// "<alias>_type_id" column; for fk "f1", table "t" and alias "owner" it gives
				// "f1.item_type_id = t.owner_type_id".
				getForeignTableCriteria = fk => string.Format(CultureInfo.InvariantCulture, "{0}.{1} = {2}.{3}_type_id", fk, ItemTypeIdColumnAlias, currentTableName, columnAlias);

				selectSqlEmptyDataSource = GetSelectSqlForEmptyDataSource(db.InnDatabase, cache, queryDataInfo);
			}

			// With no subquery, foreignJoinsString stays "" and the keyed name and permission
			// clauses below still receive it.
			if (selectSqlEmptyDataSource != null)
			{
				foreignJoinsString = JoinToForeignTableIfNecessary(currentTableName, selectSqlEmptyDataSource, queryDataInfo, getForeignTableCriteria);
			}

			string itemTypeName;
			// System properties, or properties with no candidate item types, select the SQL
			// literal NULL as the item type name.
			if (Is_System || selectSqlEmptyDataSource == null)
			{
				itemTypeName = "NULL";
			}
			else
			{
				// Qualifies the item_type_name alias with the string returned by the join step.
				itemTypeName = foreignJoinsString + "." + ItemTypeNameColumnAlias;
			}

			AddSqlClauseToSelectKeyedName(columnAlias, foreignJoinsString, queryDataInfo);
			AddSqlClauseToSelectItemTypeName(columnAlias, itemTypeName, queryDataInfo);

			AddSqlClauseToSelectPermissionValue(columnAlias, currentTableName, foreignJoinsString, queryDataInfo, cache, db, errorLookup);
		}

		private string GetSelectSqlForEmptyDataSource(IInnovatorDatabase innovatorDatabase, ICache cache, QueryDataInfo queryDataInfo)
		{
			// A null entry for this property means there is nothing to union, and the caller then
			// skips the join.
			List<string> itemProps = queryDataInfo.InformationAboutItemPropsWithEmptyDataSource[Name];
			if (itemProps == null)
			{
				return null;
			}

			string[] selectClauses = new string[itemProps.Count];

			for (int i = 0; i <= itemProps.Count - 1; i++)
			{
				string itemTypeId = itemProps[i];
				ItemTypeInfo itemType = cache.GetItemTypeFromCache(CriteriaType.ItemTypeId, itemTypeId);

				string where = "";
				// For versionable item types, each branch keeps only current generations. The
				// boolean parameter gets a name unique within this command, so several branches
				// and properties can each add their own.
				if (itemType.Is_versionable)
				{
					string param = innovatorDatabase.GetUniqueParameterName(null, "is_current", queryDataInfo.DbCommandParameters);
					queryDataInfo.DbCommandParameters.Add(param, InnovatorDataType.boolean_, 1);

					where = " WHERE [IS_CURRENT] = " + param;
				}

				// Doubling single quotes keeps the id and name valid inside the SQL string
				// literals built below.
				string safeItemTypeId = itemTypeId == null ? null : itemTypeId.Replace("'", "''");
				string safeItemTypeName = itemType.Name == null ? null : itemType.Name.Replace("'", "''");

				// Every branch selects the same column list in the same order, which UNION ALL
				// needs. The item type id and name are constants, so each row records which table
				// it came from.
				selectClauses[i] = " SELECT id, keyed_name, permission_id, owned_by_id, managed_by_id, created_by_id, team_id, '" + safeItemTypeId + "' item_type_id," + "'" + safeItemTypeName + "' item_type_name FROM " + innovatorDatabase.GetTableName(itemType) + where;
			}

			// For two ids A and B, where only B is versionable, the result is "( SELECT ... FROM A
			// UNION ALL \r\n SELECT ... FROM B WHERE [IS_CURRENT] = @p)", ready to be joined as a
			// derived table.
			return "(" + string.Join(" UNION ALL \r\n", selectClauses) + ")";
		}
	}
}
