/*
 * Versions items by copying their database rows into new generations. GetItemsToVersion reads the
 * rows to version, and InsertNewInstances inserts one new row per old row from the template that
 * GenerateInsertSql builds, then marks the highest generation of each config current. The
 * old-to-new id map that InsertNewInstances returns feeds GroupNewIdsByLifeCycleState and
 * CloneRelatedRelationships. Other helpers check update permissions, release or reject locks, and
 * reset released lifecycle states to the map's start state. FloatItems repoints references in
 * other item types from any generation to the current generation, by direct SQL update and by AML
 * VersionItem calls.
 */
#region

using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml;

using Aras.VisualBasic.CompilerServices;

#endregion

namespace Aras.Server.Core
{
	internal partial class VersionItemProxy : CCProxy, IVersionItem
	{
		internal VersionItemProxy(CallContext callContext)
			: base(callContext)
		{
		}

		#region Private methods

		/// <summary>
		/// Returns one ListDictionary per matching row, holding the listed columns, the non-system
		/// file properties and the highest generation of that row's config, in idlist order when
		/// the criteria is an idlist.
		/// </summary>
		private ListDictionary[] GetItemsToVersion(ItemTypeInfo itemType, ItemCriteria itemCriteria)
		{
			// Non-versionable types are rejected before any SQL runs.
			if (!itemType.Is_versionable)
			{
				throw ServerExceptionFactory.Create(CCO.ErrorLookup, typeof(ItemTypeNotVersionableException));
			}
			var tableName = InnDatabase.GetTableName(itemType);
			var propertiesList = new List<string>();
			var namesOfFileProperties = GetNamesOfFileProperties(itemType);
			propertiesList.Add("id");
			propertiesList.Add("config_id");
			propertiesList.Add("current_state");
			propertiesList.Add("major_rev");
			propertiesList.Add("locked_by_id");
			// The order of propertiesList fixes both the SELECT column order and the keys read
			// back from each row below.
			propertiesList.AddRange(namesOfFileProperties);

			var sb = new StringBuilder(1024);
			sb.AppendLine("SELECT ");
			// Every listed column gets a trailing comma, so the max_generation column appended
			// after the loop closes the list.
			for (var i = 0; i <= propertiesList.Count - 1; i++)
			{
				sb.Append(tableName);
				sb.Append(".");
				sb.Append(propertiesList[i]);
				sb.AppendLine(",");
			}
			sb.AppendLine("       PP.max_generation ");
			sb.Append("FROM   ");
			sb.AppendLine(tableName);
			// The derived table PP holds MAX(GENERATION) per CONFIG_ID, taken over all generations
			// of every config that has at least one row matching the criteria.
			sb.AppendLine("       INNER JOIN (SELECT MAX([GENERATION]) AS max_generation, ");
			sb.AppendLine("                          CONFIG_ID ");
			sb.Append("                   FROM   ");
			sb.AppendLine(tableName);
			sb.AppendLine("                   WHERE  config_id IN (SELECT CONFIG_ID ");
			sb.Append("                                        FROM   ");
			sb.AppendLine(tableName);
			sb.Append("                   WHERE  ");
			sb.Append(itemCriteria.SqlClause);
			sb.AppendLine(")");
			sb.AppendLine("                   GROUP  BY CONFIG_ID) PP ");
			sb.Append("         ON PP.CONFIG_ID = ");
			sb.Append(tableName);
			sb.AppendLine(".CONFIG_ID ");
			// The outer WHERE repeats the criteria, so only matching rows come back, each carrying
			// its whole config's maximum. Example: the criteria matches generation 2 of a config
			// that has generations 1 to 4, giving that row with max_generation 4.
			sb.AppendLine("WHERE ");
			sb.Append(itemCriteria.SqlClause);

			// The criteria clause appears twice in the SQL but both places use the same parameter,
			// built once from itemCriteria.
			var parameterCollection = new InnovatorDBCommandParameterCollection(itemCriteria);
			var rs = InnDatabase.ExecuteSelectCommand(sb.ToString(), parameterCollection);
			// A criteria matching no row throws ItemNotFoundException instead of returning an
			// empty array.
			if (rs.Eof)
			{
				throw ItemNotFoundException.Create(CCO.ErrorLookup, new FailedItemDetails(itemType.Name, itemCriteria));
			}
			var retval = new ListDictionary[rs.RowsNumber];
			for (var rowCount = 0; rowCount <= rs.RowsNumber - 1; rowCount++)
			{
				var properties = new ListDictionary();
				for (var i = 0; i <= propertiesList.Count - 1; i++)
				{
					var prop = propertiesList[i];
					// Values are stored as read from the data set, without conversion, under the
					// property name as key.
					properties.Add(prop, rs[prop]);
				}
				properties.Add("max_generation", rs["max_generation"]);
				retval[rowCount] = properties;
				rs.MoveNext();
			}
			// Idlist criteria are reordered to follow the ids in the request; other criteria keep
			// the database order.
			return OrderVersionItemsProperties(retval, itemCriteria);
		}

		/// <summary>
		/// Returns the id of every row whose CONFIG_ID is shared with a row matching the criteria,
		/// that is, all generations of the matched items, in no set order; no match gives an empty
		/// array.
		/// </summary>
		private string[] GetIdsOfAllGenerationsForVersionedItems(ItemTypeInfo itemType, ItemCriteria itemCriteria)
		{
			var tableName = InnDatabase.GetTableName(itemType);
			var sqlStr = "SELECT ID " + "\r\n" + "FROM   " + tableName + "\r\n" + "WHERE  CONFIG_ID IN (SELECT CONFIG_ID " + "\r\n" + "                     FROM   " + tableName + "\r\n" + "                     WHERE  " + itemCriteria.SqlClause + ")";
			var rows = InnDatabase.ExecuteSelectCommand(sqlStr, new InnovatorDBCommandParameterCollection(itemCriteria));
			var retval = new string[rows.RowsNumber];
			for (var i = 0; i <= rows.RowsNumber - 1; i++)
			{
				retval[i] = (Conversions.ToString(rows["id"]));
				rows.MoveNext();
			}
			return retval;
		}

		/// <summary>
		/// Collects the id of every row and checks can_update for the whole batch in one call to
		/// the permissions service.
		/// </summary>
		private void CheckPermissions(ItemTypeInfo itemType, ListDictionary[] versionItemsProperties)
		{
			var ids = new string[versionItemsProperties.Length];
			for (var i = 0; i <= versionItemsProperties.Length - 1; i++)
			{
				var row = versionItemsProperties[i];
				ids[i] = Conversions.ToString(row["id"]);
			}

			CCO.Permissions.CheckPermissions(itemType, ids, PermissionType.can_update);
		}

		/// <summary>
		/// Maps each old row's current_state to the set of new ids created for rows in that state;
		/// a null state becomes the key "". Every row's id must be a key in oldIdsNewIds, or the
		/// dictionary indexer fails.
		/// </summary>
		private static Dictionary<string, HashSet<string>> GroupNewIdsByLifeCycleState(ListDictionary[] versionItemsProperties, IDictionary<string, string> oldIdsNewIds)
		{
			var rowCount = versionItemsProperties.Length;
			var retval = new Dictionary<string, HashSet<string>>(rowCount); //state-to-new_ids_with_this_state

			for (var i = 0; i <= rowCount - 1; i++)
			{
				var props = versionItemsProperties[i];
				var state = Conversions.ToString(props["current_state"]) ?? "";
				Utilities.AddValueToListDictionary(retval, state, oldIdsNewIds[Conversions.ToString(props["id"])]);
			}
			return retval;
		}

		/// <summary>
		/// For every state group whose lifecycle state is released, moves the new generations to
		/// the start state of that state's lifecycle map and records history around the change;
		/// returns true if any group was reset.
		/// </summary>
		private bool HandleLifeCycleChanges(ItemTypeInfo itemType, Dictionary<string, HashSet<string>> newIdsGroupedByState)
		{
			var lcChanged = false;
			foreach (var state_ids in newIdsGroupedByState)
			{
				var oldLcsId = state_ids.Key;
				// The "" key holds rows without a lifecycle state; they are left untouched.
				if (string.IsNullOrEmpty(oldLcsId))
				{
					continue;
				}

				var lcs = CCO.Cache.GetLCSFromCache_New(oldLcsId);
				// Non-released states are kept as copied from the old generation.
				if (!lcs.Set_is_released)
				{
					continue;
				}
				lcChanged = true;

				//This item in versioned, its LC state was changed to map's start state

				var lcMap = CCO.Cache.GetLcMapFromCache(lcs.SourceID);
				// The same map id is passed as old and new map because only the state changes;
				// BeforeAction and AfterAction bracket SetItemState so history sees the same id
				// list both times.
				var idList = state_ids.Value.ToArray();
				CCO.History.BeforeAction(HistorableActions.ResetLifeCycleState, itemType, idList);
				CCO.LifeCycle.SetItemState(itemType, idList, null, lcMap.StartStateID, new SetItemStateInstructions());
				CCO.History.AfterAction(HistorableActions.ResetLifeCycleState, itemType, idList,
				                        CCO.LifeCycle.GetActionParams4History(
				                        	HistorableActions.ResetLifeCycleState,
				                        	oldStateId: oldLcsId,
				                        	newStateId: lcMap.StartStateID,
				                        	oldLcMapId: lcMap.Id,
				                        	newLcMapId: lcMap.Id));
			}

			return lcChanged;
		}

		/// <summary>
		/// Builds an INSERT ... SELECT template that copies one existing row of the table into a
		/// new row. The placeholders are filled by InsertNewInstances: {0} new id, {1} generation,
		/// {2} major_rev and {3} the id of the row being copied.
		/// </summary>
		private string GenerateInsertSql(ItemTypeInfo itemTypeInfo, VersionItemOptions options)
		{
			var tableName = InnDatabase.GetTableName(itemTypeInfo);
			var properties = itemTypeInfo.GetProperties(CCO.Cache);
			var maxIndex = properties.Count - 1;
			var props = new List<string>(maxIndex);
			var values = new List<string>(maxIndex);

			//we only seek primary instance prop-s, not generation-related
			for (var i = 0; i <= maxIndex; i++)
			{
				var prop = properties[i];
				// Properties of these three data types are left out of both the column list and
				// the SELECT list.
				switch (prop.Data_type)
				{
					case InnovatorDataType.federated_:
					case InnovatorDataType.foreign_:
					case InnovatorDataType.ml_string_:
						continue;
				}
				var name = prop.Name;
				// By default the value expression is the column name itself, so the SELECT copies
				// the old row's value unchanged.
				var value = name;

				//copy primary instance prop values to the generation
				if (string.Equals(name, "id", StringComparison.Ordinal))
				{
					value = "{0}";
				}
				else if (string.Equals(name, "release_date", StringComparison.Ordinal) ||
						 string.Equals(name, "effective_date", StringComparison.Ordinal))
				{
					// Release and effective dates are cleared on the new generation.
					value = "NULL";
				}
				else if (string.Equals(name, "generation", StringComparison.Ordinal))
				{
					value = "{1}";
				}
				else if (string.Equals(name, "locked_by_id", StringComparison.Ordinal))
				{
					// The item type default can be overridden per call; @userID is added to the
					// parameters by ExecuteInsertSql.
					var lockVal = itemTypeInfo.LockNewInstanceOnVersion;
					if (options.LockNewInstanceOnVersion != null)
						lockVal = (bool)options.LockNewInstanceOnVersion;
					//if user set lockOnVersion then locked by id of new generation = user id 
					value = lockVal ? "@userID" : "NULL";
				}
				else if (string.Equals(name, "major_rev", StringComparison.Ordinal))
				{
					value = "{2}";
				}

				props.Add(name);
				values.Add(value);
			}

			//The UNIQUE constraint is always placed on the same column regardless if the instance is primary or generation
			//primary --> 1
			//generation --> NULL, so the contrain won't complain when a generation (not a primary) is added				
			//and since ID can't be NULL and will uniquely identify the generations
			//we can have something like this and we don't need to drop the constraint, at least not for this purpose

			props.Add("[ARAS:UNIQUENESS_HELPER]");
			// The helper column gets the new id, so every inserted row has a distinct, non-null
			// value until the is-current update sets it to NULL on the current generation.
			values.Add("{0}");

			// Example for a table T with columns id, name and generation: INSERT INTO T
			// (id,name,generation,[ARAS:UNIQUENESS_HELPER]) (SELECT {0},name,{1},{0} FROM T WHERE
			// [ID] = {3}). The result goes through AppendFormat, so any literal brace in it would
			// be read as a placeholder.
			var insertTemplate = @"INSERT INTO " + tableName + @"
	(" + String.Join(",", props.ToArray()) + @")
	(
		SELECT " + String.Join(",", values.ToArray()) + @"
		FROM " + tableName + @" WHERE [ID] = {3}
	)

";
			return insertTemplate;
		}

		/// <summary>
		/// Checks the lock on every row before versioning: with doVersionUnlock set, rows for which
		/// IsLocked returns true are unlocked together at the end; a row locked by someone else
		/// throws.
		/// </summary>
		private void UnlockVersionedItems(ItemTypeInfo itemType, ListDictionary[] versionedItemsWithProperties, bool doVersionUnlock)
		{
			var itemIdToLockerIdReferences = new Dictionary<string, string>(versionedItemsWithProperties.Length);

			for (var i = 0; i <= versionedItemsWithProperties.Length - 1; i++)
			{
				var row = versionedItemsWithProperties[i];
				var itemId = Conversions.ToString(row["id"]);
				var lockedByIdObj = row["locked_by_id"];
				var lockerId = Conversions.ToString(lockedByIdObj);
				// Rows with no locked_by_id are not locked and need no check.
				if (string.IsNullOrEmpty(lockerId))
				{
					continue;
				}

				//the user has the item locked
				if (CCO.LockUnlock.IsLocked(CCO.DB.InnDatabase, CCO.Cache, CCO.Variables, CCO.ErrorLookup, itemType, itemId, lockerId))
				{
					// Without doVersionUnlock such a row stays locked and raises no error.
					if (doVersionUnlock)
					{
						itemIdToLockerIdReferences.Add(itemId, lockerId);
						continue;
					}
				}
				else
				{
					//someone else has the item locked
					if (CCO.LockUnlock.IsLockedByAny(CCO.DB.InnDatabase, CCO.Cache, CCO.ErrorLookup, itemType.Id, itemId))
					{
						// The throw happens inside the loop, before the batched UnlockItems call,
						// so no row is unlocked when any row fails.
						throw ItemIsLockedBySomeoneElseException.Create(CCO.ErrorLookup, new FailedItemDetails(itemType.Name, CriteriaType.Id, itemId));
					}
				}
			}
			if (doVersionUnlock && itemIdToLockerIdReferences.Count > 0)
			{
				// One UnlockItems call releases all collected rows, each paired with the locker id
				// read from its row.
				CCO.LockUnlock.UnlockItems(CCO.DB.InnDatabase, CCO.XML, CCO.Cache, CCO.Variables, CCO.ErrorLookup, CCO.ServerEvents, CCO.DeleteItem, itemType, itemIdToLockerIdReferences);
			}
		}

		/// <summary>
		/// Finds every item type with properties that float to this versioned type, and repoints
		/// the references in those types that point to any generation of the versioned items.
		/// </summary>
		private void FloatPropertiesAndRelationships(ItemTypeInfo typeOfVersionedItem, string[] allGenerationsIds)
		{
			var refToWhereUsed = GetWhereUsedAsDataSource(typeOfVersionedItem);
			// An empty map means no property uses this type as a floating data source.
			if (refToWhereUsed.Count == 0)
			{
				return;
			}

			foreach (var keyValuePair in refToWhereUsed)
			{
				var typeChainItemId = keyValuePair.Key;
				var itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, typeChainItemId);
				var properties = keyValuePair.Value.ToArray();
				var whereUsedInfo = GetInformationAboutAffectedItems(itemType, properties, allGenerationsIds);
				var idsToUpdate = whereUsedInfo.Ids;
				// Types with no rows referencing these generations are skipped before any cache or
				// SQL work.
				if (!idsToUpdate.Any())
				{
					continue;
				}
				// The cached entries of the affected items are cleared before their rows are
				// changed.
				CCO.Cache.ClearCacheByID(string.Empty, idsToUpdate, true);
				var idsOfReferencedGenerations = whereUsedInfo.IdsOfReferencedGenerations;
				// Only the generation ids actually found in the affected rows are passed on, not
				// the full allGenerationsIds list.
				FloatItems(typeOfVersionedItem, itemType, properties, idsOfReferencedGenerations, idsToUpdate);
			}
		}

		/// <summary>
		/// Runs the SQL pass and then the AML pass with the same lists; each pass uses the clause
		/// that GetSqlClauseToFloatViaSQL returns for its mode.
		/// </summary>
		internal void FloatItems(ItemTypeInfo versionedItemType, ItemTypeInfo itemTypeToFloat, IList<string> propertiesToUpdate, IList<string> allGenerationsIds, IList<string> idsToUpdate)
		{
			FloatItems(FloatMode.SQL, versionedItemType, itemTypeToFloat, propertiesToUpdate, allGenerationsIds, idsToUpdate);
			FloatItems(FloatMode.AML, versionedItemType, itemTypeToFloat, propertiesToUpdate, allGenerationsIds, idsToUpdate);
		}

		/// <summary>
		/// SQL mode updates the floating rows in place. AML mode selects the new values and hands
		/// each row to GenerateAndExecuteAmlToFloatItems.
		/// </summary>
		private void FloatItems(FloatMode mode, ItemTypeInfo versionedItemType, ItemTypeInfo itemTypeToFloat, IList<string> propertiesToUpdate, IList<string> allGenerationsIds, IList<string> idsToUpdate)
		{
			var tableName = InnDatabase.GetTableName(versionedItemType);
			var tableOfFloatingItem = InnDatabase.GetTableName(itemTypeToFloat);

			const string t1 = "t1";
			// t1 is the alias of the versioned table in the CTE below, so the generation criteria
			// is bound to t1.[ID].
			var t1ItemCriteria = new ItemCriteria(CCO.ErrorLookup, t1 + ".[ID]", allGenerationsIds);

			var floatingItemCriteria = new ItemCriteria(CCO.ErrorLookup, tableOfFloatingItem + ".[ID]", idsToUpdate);
			// The suffix keeps the two criteria's parameter names distinct within the one shared
			// collection.
			floatingItemCriteria.ParamName += "_idsToUpdate";

			var parameterCollection = new InnovatorDBCommandParameterCollection();
			parameterCollection.Add(t1ItemCriteria);
			parameterCollection.Add(floatingItemCriteria);
			parameterCollection.Add("@is_current", InnovatorDataType.boolean_, 1);
			parameterCollection.Add("@float", InnovatorDataType.string_, "float");
			parameterCollection.Add("@hard_float", InnovatorDataType.string_, "hard_float");

			var r = itemTypeToFloat.GetSqlClauseToFloatViaSQL(CCO, joins: null, pars: parameterCollection, floatMode: mode);
			// A null clause means nothing to float in this mode; an empty clause still runs,
			// without the extra AND.
			if (r.Clause == null)
			{
				return; //nothing to float
			}

			var xmlBlue = new StringBuilder(1024);
			// The CTE maps each listed generation id to the current generation of the same config.
			// Example: a config with generations g1 and g2 and current g3 gives (g1,g3), (g2,g3),
			// (g3,g3) in SQL mode; AML mode drops (g3,g3). The LEFT JOIN yields a NULL new_id for
			// a config without a current row.
			xmlBlue.AppendLine("WITH cte(old_id, new_id) ");
			xmlBlue.AppendLine("     AS (SELECT t1.[ID], ");
			xmlBlue.AppendLine("                t2.id ");
			xmlBlue.Append("         FROM   ");
			xmlBlue.Append(tableName);
			xmlBlue.AppendLine(" AS t1 ");
			xmlBlue.Append("                LEFT JOIN ");
			xmlBlue.Append(tableName);
			xmlBlue.AppendLine(" AS t2 ");
			xmlBlue.AppendLine("                  ON t1.[CONFIG_ID] = t2.[CONFIG_ID] ");
			xmlBlue.AppendLine("                     AND t2.[IS_CURRENT] = @is_current ");
			xmlBlue.Append("         WHERE  ");
			if (mode == FloatMode.AML)
			{
				xmlBlue.AppendLine(" t1.[ID] <> t2.[ID] ");
				xmlBlue.Append("                    AND ");
			}
			xmlBlue.Append(t1ItemCriteria.SqlClause);
			xmlBlue.AppendLine(")");

			if (mode == FloatMode.SQL)
			{
				xmlBlue.Append(" UPDATE ");
				xmlBlue.AppendLine(tableOfFloatingItem);
				xmlBlue.Append(" SET ");
			}
			else
			{
				xmlBlue.Append(" SELECT ");
			}

			// Each property gets its own alias cte_0, cte_1 and so on, joined on that property's
			// column, so several properties are remapped in one statement.
			var joins = new List<string>(propertiesToUpdate.Count);
			joins.Add(" FROM " + tableOfFloatingItem);
			var statements = new List<string>(propertiesToUpdate.Count);
			if (mode == FloatMode.AML)
				statements.Add(tableOfFloatingItem + ".[ID]");
			var jCount = propertiesToUpdate.Count;
			for (var i = 0; i <= jCount - 1; i++)
			{
				var jName = "cte_" + Conversions.ToString(i);
				var propToUpdate = propertiesToUpdate[i];
				string propUpdate;
				if (mode == FloatMode.AML)
				{
					// In AML mode a related_id whose behavior does not float becomes NULL, which
					// the AML step skips as an empty value.
					propUpdate = " NULL ";
				}
				else
					propUpdate = tableOfFloatingItem + "." + propToUpdate;

				// For relationships, related_id moves only when BEHAVIOR is float or hard_float;
				// other behaviors keep the current value in SQL mode.
				if (itemTypeToFloat.Is_relationship && string.Equals(propToUpdate, "related_id", StringComparison.Ordinal))
				{
					//For storing the result of the float relationship, we should take id of related item based on BEHAVIOR value
					//so manually created relationship float arount
					statements.Add("       " + propToUpdate + " = CASE " + tableOfFloatingItem + @".[BEHAVIOR] 
                      WHEN @float THEN " + jName + @".new_id 
                      WHEN @hard_float THEN " + jName + @".new_id 
                      ELSE " + propUpdate + @"
                    END 
");
				}
				else
				{
					if (mode == FloatMode.SQL)
						statements.Add(propToUpdate + " = " + jName + ".new_id ");
					else
						statements.Add(jName + ".new_id AS " + propToUpdate);
				}
				joins.Add(@"       LEFT JOIN cte AS " + jName + @"
         ON " + tableOfFloatingItem + "." + propToUpdate + "= " + jName + ".old_id ");
			}
			xmlBlue.Append(string.Join(",", statements));
			xmlBlue.Append(string.Join("\r\n", joins));
			// Read before the WHERE is built, to decide whether the mode's clause is added with
			// AND.
			var clauseNotEmpty = r.Clause.Length > 0;
			if (!string.IsNullOrEmpty(r.Joins))
			{
				xmlBlue.Append(" ");
				xmlBlue.Append(r.Joins);
			}
			xmlBlue.Append(" WHERE ");
			xmlBlue.AppendLine(floatingItemCriteria.SqlClause);
			if (clauseNotEmpty)
			{
				xmlBlue.Append(" AND ");
				xmlBlue.Append(r.Clause);
			}

			// SQL mode ends after the UPDATE runs.
			if (mode == FloatMode.SQL)
			{
				InnDatabase.ExecuteSQL(xmlBlue.ToString(), parameterCollection);
				return;
			}

			// Rows come back grouped by config and in generation order, so each config's
			// generations are versioned in sequence.
			xmlBlue.Append(" ORDER BY ");
			xmlBlue.Append(tableOfFloatingItem);
			xmlBlue.Append(".config_id, ");
			xmlBlue.Append(tableOfFloatingItem);
			xmlBlue.Append(".generation");

			GenerateAndExecuteAmlToFloatItems(itemTypeToFloat, InnDatabase.ExecuteSelectCommand(xmlBlue.ToString(), parameterCollection), propertiesToUpdate);
		}

		/// <summary>
		/// For each row, builds an Item of the floating type with its id and every non-empty new
		/// property value and passes it to VersionItem with permissions ignored; the first fault in
		/// a response throws and stops the remaining rows.
		/// </summary>
		private void GenerateAndExecuteAmlToFloatItems(ItemTypeInfo itemTypeToFloat, IInnovatorDataSet rs, IList<string> propertiesToUpdate)
		{
			if (rs == null || rs.Eof)
			{
				return;
			}
			var versionItemOptions = new VersionItemOptions { IgnorePermissions = true };
			while (!rs.Eof)
			{
				var doc = XML.CreateNewXMLDocument("<Item />");
				var responseDoc = CreateXMLDocument();
				var context = doc.DocumentElement;
				context.SetAttribute("type", itemTypeToFloat.Name);
				context.SetAttribute("id", Conversions.ToString(rs["id"]));
				var updatedOneProperty = false;
				for (var i = 0; i <= propertiesToUpdate.Count - 1; i++)
				{
					var property = propertiesToUpdate[i];
					var propertyValue = Conversions.ToString(rs[property]);
					// Empty values, including the NULLs that AML mode produces, are not set on the
					// item.
					if (string.IsNullOrEmpty(propertyValue))
					{
						continue;
					}
					XML.SetItemProperty(context, property, propertyValue);
					updatedOneProperty = true;
				}

				// A row without any new value produces no VersionItem call.
				if (updatedOneProperty)
				{
					VersionItem(doc, versionItemOptions, responseDoc);
					if (XML.HasAnyFault(responseDoc))
					{
						throw new InnovatorServerException(responseDoc);
					}
				}
				rs.MoveNext();
			}
		}

		/// <summary>
		/// Selects the id and floated property values of rows in itemType whose floated properties
		/// point to any of the given generation ids, limited to current rows when floating affects
		/// only the current configuration.
		/// </summary>
		private InformationAboutAffectedItems GetInformationAboutAffectedItems(ItemTypeInfo itemType, string[] properties, IList<string> generationIDs)
		{
			const string t = "t";

			var t1ItemCriteria = new ItemCriteria(CCO.ErrorLookup, generationIDs);
			var parameterCollection = new InnovatorDBCommandParameterCollection(t1ItemCriteria);
			var plen = properties.Count();
			var xmlBlue = new StringBuilder(1024);
			xmlBlue.Append(" SELECT " + t + ".id");
			for (var i = 0; i <= plen - 1; i++)
			{
				xmlBlue.Append(", " + t + ".");
				xmlBlue.Append(properties[i]);
			}
			xmlBlue.AppendLine();
			xmlBlue.Append(" FROM ");
			xmlBlue.Append(InnDatabase.GetTableName(itemType));
			xmlBlue.Append(" AS t");

			// For an Idlist criteria, its SqlClause is used as a row source aliased tvr, and the
			// properties are compared with tvr.id below.
			if (t1ItemCriteria.CriteriaType == ItemCriteriaType.Idlist)
			{
				xmlBlue.Append(", ");
				xmlBlue.Append(t1ItemCriteria.SqlClause);
				xmlBlue.Append(" AS tvr");
			}
			xmlBlue.AppendLine();
			List<string> plist = null;

			//we need to filter out id, config_id peoperties of affected items for relationship items
			//and then search for sources for these relationship items,
			//in separate query we will retrieve required information
			//and will merge together with sources
			//so, if property was config_id then it's value will be retrieved from relationship item
			//and value of property source_id will be from the source
			if (itemType.ItemsAffectedByFloating == ItemsAffectedByFloating.ItemsInCurrentConfiguration && itemType.Is_relationship)
			{
				plist = new List<string>();
				var i = 1;
				var reltype = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.RelationshipTypeId, itemType.Id);
				var source = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, reltype.Source_id);
				// The walk continues while the source is itself a relationship. Example: a
				// relationship whose source type is a relationship on a plain item gets p1 for
				// that source and p2 for the plain item.
				while (source != null)
				{
					var name = "p" + i.ToString(CultureInfo.InvariantCulture);
					xmlBlue.Append(", ");
					xmlBlue.Append(InnDatabase.GetTableName(source));
					xmlBlue.Append(" AS ");
					xmlBlue.Append(name);
					plist.Add(name);
					i++;
					if (source.Is_relationship)
					{
						reltype = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.RelationshipTypeId, source.Id);
						source = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, reltype.Source_id);
					}
					else
					{
						source = null;
					}
				}
			}

			xmlBlue.AppendLine(" WHERE ");
			var needOr = false;
			// The match is limited to current rows; for relationships, each link t.source_id =
			// p1.id, p1.source_id = p2.id and so on also requires the parent to be current.
			if (itemType.ItemsAffectedByFloating == ItemsAffectedByFloating.ItemsInCurrentConfiguration)
			{
				parameterCollection.Add("@is_current", InnovatorDataType.boolean_, "1");
				xmlBlue.AppendLine("(");
				xmlBlue.AppendLine("t." + "is_current=@is_current");

				if (itemType.Is_relationship)
				{
					//filtering
					var count = plist.Count;
					var prev = t;
					for (var i = 0; i <= count - 1; i++)
					{
						var cur = plist[i];
						xmlBlue.Append(" AND ");
						xmlBlue.Append(prev);
						xmlBlue.Append(".source_id = ");
						xmlBlue.Append(cur);
						xmlBlue.Append(".id");
						xmlBlue.Append(" AND ");
						xmlBlue.Append(cur);
						xmlBlue.AppendLine(".is_current = @is_current");
						prev = cur;
					}
				}
				xmlBlue.AppendLine(")");
				needOr = true;
			}

			if (needOr)
				xmlBlue.AppendLine("AND");
			xmlBlue.AppendLine("(");
			string paramNameForCycle = null;

			//in FloatItems we enumerate all the ids to float
			//so idlist tvr.id will contain all the ids of a versioned item generations
			//while id contains only one generation from the ids list (comes when called by recursion)
			switch (t1ItemCriteria.CriteriaType)
			{
				case ItemCriteriaType.Id:
					paramNameForCycle = t1ItemCriteria.ParamName;
					break;
				case ItemCriteriaType.Idlist:
					paramNameForCycle = "tvr.id";
					break;
			}

			// The conditions are ORed, so a row matches when any floated property refers to any
			// listed generation.
			for (var i = 0; i <= plen - 1; i++)
			{
				if (i > 0)
				{
					xmlBlue.Append(" OR ");
				}
				xmlBlue.Append(t);
				xmlBlue.Append(".");
				xmlBlue.Append(properties[i]);
				xmlBlue.Append(" = ");
				xmlBlue.AppendLine(paramNameForCycle);
			}
			xmlBlue.AppendLine(")");

			var rs = InnDatabase.ExecuteSelectCommand(xmlBlue.ToString(), parameterCollection);

			return new InformationAboutAffectedItems(rs, properties);
		}

		/// <summary>
		/// Holds the ids of the matched rows and the distinct non-empty values of their floated
		/// properties, which are the generation ids those rows refer to.
		/// </summary>
		private class InformationAboutAffectedItems
		{
			private readonly string[] ids;
			private readonly string[] idsOfReferencedGenerations;

			internal InformationAboutAffectedItems(IInnovatorDataSet rs, string[] properties)
			{
				var rsCount = rs.RowsNumber;
				ids = new string[rsCount];

				// An empty result gives an empty Ids array and an empty IdsOfReferencedGenerations
				// array.
				if (rs.Eof)
				{
					idsOfReferencedGenerations = new string[] { };
					return;
				}

				// The HashSet removes duplicates, so two rows pointing to the same generation add
				// one entry.
				var propertyValues = new HashSet<string>();
				for (var i = 0; i <= rs.RowsNumber - 1; i++)
				{
					var id = Conversions.ToString(rs["id"]);
					ids[i] = id;

					for (var j = 0; j <= properties.Count() - 1; j++)
					{
						var propertyValue = Conversions.ToString(rs[properties[j]]);
						if (!string.IsNullOrEmpty(propertyValue))
						{
							propertyValues.Add(propertyValue);
						}
					}
					rs.MoveNext();
				}

				idsOfReferencedGenerations = propertyValues.ToArray();
			}

			internal string[] Ids { get { return ids; } }
			internal string[] IdsOfReferencedGenerations { get { return idsOfReferencedGenerations; } }
		}

		/// <summary>
		/// Returns a map from item type id to the names of item-typed properties whose data source
		/// is one of this type's possible ids and which float: a float or hard_float behavior, or
		/// related_id on a relationship. id, config_id, source_id and polymorphic types are
		/// excluded.
		/// </summary>
		private Dictionary<string, List<string>> GetWhereUsedAsDataSource(ItemTypeInfo itemType)
		{
			var criteriaParentItem = new ItemCriteria(CCO.ErrorLookup, "prp.[DATA_SOURCE]", itemType.PossibleIDsInPropertyDataSource);
			const string template = @"
SELECT prp.[NAME], 
       it.[ID] 
FROM   {0} AS prp 
       INNER JOIN {1} AS it 
         ON prp.[source_id] = it.[id] 
       LEFT JOIN {2} rt 
         ON rt.RELATIONSHIP_ID = it.ID 
WHERE  prp.[DATA_TYPE] = @data_type 
       AND 1 = CASE 
                 WHEN ( prp.[ITEM_BEHAVIOR] = @item_behavior1 
                         OR prp.[ITEM_BEHAVIOR] = @item_behavior2 )THEN 1 
                 WHEN it.IS_RELATIONSHIP = @true 
                      AND prp.[NAME] = @prelated_id THEN 1 
                 ELSE 0 
               END 
       AND prp.[NAME] <> @pid 
       AND prp.[NAME] <> @pconfig_id 
       AND prp.[NAME] <> @psource_id 
       AND it.implementation_type <> @polymorphic 
       AND {3}
ORDER  BY it.[IS_RELATIONSHIP] ";

			// The table names and the data-source criteria clause are placed into the template;
			// all literal values are bound as parameters.
			var sqlStr = String.Format(CultureInfo.InvariantCulture, template, InnDatabase.GetTableName("Property"), InnDatabase.GetTableName("ItemType"), InnDatabase.GetTableName("RelationshipType"), criteriaParentItem.SqlClause);

			var parameterCollection = new InnovatorDBCommandParameterCollection(criteriaParentItem);
			parameterCollection.Add("@data_type", InnovatorDataType.string_, "item");
			parameterCollection.Add("@true", InnovatorDataType.boolean_, "1");
			parameterCollection.Add("@item_behavior1", InnovatorDataType.string_, "float");
			parameterCollection.Add("@item_behavior2", InnovatorDataType.string_, "hard_float");
			parameterCollection.Add("@pid", InnovatorDataType.string_, "id");
			parameterCollection.Add("@pconfig_id", InnovatorDataType.string_, "config_id");
			parameterCollection.Add("@psource_id", InnovatorDataType.string_, "source_id");
			parameterCollection.Add("@prelated_id", InnovatorDataType.string_, "related_id");
			parameterCollection.Add("@polymorphic", InnovatorDataType.string_, "polymorphic");

			var retval = new Dictionary<string, List<string>>(); //typeChainItemId to list of propertyids
			var rs = InnDatabase.ExecuteSelectCommand(sqlStr, parameterCollection);
			while (!rs.Eof)
			{
				// Rows are grouped per item type id, with one property name added for each row.
				Utilities.AddValueToListDictionary(retval, Conversions.ToString(rs["id"]), Conversions.ToString(rs["name"]));
				rs.MoveNext();
			}

			return retval;
		}

		/// <summary>
		/// Returns old ids to new ids relative map
		/// </summary>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
		private Dictionary<string, string> CloneRelatedRelationships(ItemTypeInfo itemType, ListDictionary[] versionItems, Dictionary<string, string> oldIdsNewIds)
		{
			// With no relationship types nothing is cloned and null is returned, so callers must
			// accept a null map.
			var relTypeList = CCO.Cache.GetRelTypesListFromCache(itemType.Id, true);
			if (relTypeList.Count == 0)
			{
				return null; //no relationships at all
			}

			//currently, we do not process permissions of the relationships while versioning
			//we have only criteria on the source when search for relationships...

			#region getting relationships info, execution preparation

			var idlist = new string[versionItems.Length];
			for (var i = 0; i <= versionItems.Length - 1; i++)
			{
				var record = versionItems[i];
				idlist[i] = Conversions.ToString(record["id"]);
			}

			// The criteria holds the ids of the old rows; relationships are looked up on the old
			// source items.
			var sourceIdCriteria = new ItemCriteria(CCO.ErrorLookup, "[SOURCE_ID]", idlist);

			var templates = new string[relTypeList.Count];
			for (var i = 0; i <= relTypeList.Count - 1; i++)
			{
				// Each SELECT adds a constant column with its index i into relTypeList, so after
				// the UNION ALL rs[2] tells which relationship type a row came from.
				templates[i] = @"
SELECT [ID], 
       [SOURCE_ID], 
       " + Conversions.ToString(i) + @"
FROM   " + InnDatabase.GetTableName(relTypeList[i]) + @"
WHERE  [IS_CURRENT] = @true 
       AND " + sourceIdCriteria.SqlClause + @"";
			}

			var sql = string.Join(" UNION ALL ", templates);
			var parameterCollection = new InnovatorDBCommandParameterCollection(sourceIdCriteria);
			parameterCollection.Add("@true", InnovatorDataType.boolean_, "1");
			var rs = InnDatabase.ExecuteSelectCommand(sql, parameterCollection);
			// Null is also returned when no current relationship exists.
			if (rs.Eof)
			{
				return null;
			}
			#endregion

			#region processing data
			var typeTypeIdToOldNewRelIdsRef = new Dictionary<RelationshipTypeInfo, Dictionary<string, string>>(rs.RowsNumber); //type of relationship = [oldId, newId]
			var newItemOldIdToNewRelIdRef = new Dictionary<string, string>(rs.RowsNumber); //oldRelId = newRelId without type
			var sourceToRelTypes = new Dictionary<string, Dictionary<int, List<string>>>(); //sourceId = listof ids groupeed by type

			// Groups relationship ids by source id and then by relationship type index, so each
			// copy call covers one source and one type.
			while (!rs.Eof)
			{
				var sourceItemId = Conversions.ToString(rs["source_id"]);
				var relId = Conversions.ToString(rs["id"]);
				var relIndex = Conversions.ToInteger(rs[2]);
				Dictionary<int, List<string>> relIdsByType = null;
				if (!sourceToRelTypes.TryGetValue(sourceItemId, out relIdsByType))
				{
					relIdsByType = new Dictionary<int, List<string>>();
					sourceToRelTypes[sourceItemId] = relIdsByType;
				}
				List<string> relIds;
				if (!relIdsByType.TryGetValue(relIndex, out relIds))
				{
					relIds = new List<string>();
					relIdsByType[relIndex] = relIds;
				}
				relIds.Add(relId);
				rs.MoveNext();
			}
			#endregion

			foreach (var sourceItemId in sourceToRelTypes.Keys)
			{
				var relIdsByIndex = sourceToRelTypes[sourceItemId];

				foreach (var relIndex in relIdsByIndex.Keys)
				{
					#region create relationship items using copy_item2_internal

					var idsOfRel = relIdsByIndex[relIndex];
					// The source id must be in oldIdsNewIds; the new id becomes the source of the
					// copied relationships.
					var newSourceItemId = oldIdsNewIds[sourceItemId]; //for both: into the moved idlist and to the RelProcessor variable

					var doceee = CreateXMLDocument();
					var options = new CopyItemOptions();
					options.CopyConfigId = false; //default value
					options.PredefinedSourceId = newSourceItemId;
					options.CopyRelatedItem = false;
					options.RootItemOriginalId = sourceItemId; //default value

					var relType = relTypeList[relIndex];
					var xmlRedStrChunk1 = new StringBuilder();
					// Example: <Item type='R' idlist='r1,r2' do_lock='0'
					// parent_type_name='P'><source_id>s</source_id></Item>; source_type is added
					// only when the relationship type has no Source_id.
					xmlRedStrChunk1.AppendFormat(CultureInfo.InvariantCulture,
						"<Item type='{0}' idlist='{1}' do_lock='0' parent_type_name='{2}'><source_id>{3}</source_id>",
						relType.Name, string.Join(",", idsOfRel), itemType.Name, sourceItemId);
					options.RootItemCopiedAs = new CopiedItemInfo(newSourceItemId, itemType);
					if (string.IsNullOrEmpty(relType.Source_id))
						xmlRedStrChunk1.AppendFormat(CultureInfo.InvariantCulture, "<source_type>{0}</source_type>",
							itemType.Id);
					xmlRedStrChunk1.Append("</Item>");
					doceee.LoadXml(xmlRedStrChunk1.ToString());

					var doteee = CreateXMLDocument();
					// CopyItem2Internal copies the relationships onto the new source without
					// copying related items, because CopyRelatedItem is false.
					CCO.ExportImport.CopyItem2Internal(doceee, options, doteee, false, false);
					if (XML.HasAnyFault(doteee))
					{
						throw new InnovatorServerException(doteee);
					}

					var responseItem = CCO.XML.GetNotNullResponseItem(doteee);
					// A copy of several items reports an idlist; a single copy reports only id,
					// which Split turns into one element.
					var newIdsStr = responseItem.GetAttribute("idlist");
					if (string.IsNullOrEmpty(newIdsStr))
					{
						newIdsStr = responseItem.GetAttribute("id");
					}
					var newIds = newIdsStr.Split(',');
					#endregion

					Dictionary<string, string> relShipsToMap;
					if (!typeTypeIdToOldNewRelIdsRef.TryGetValue(relType, out relShipsToMap))
					{
						relShipsToMap = new Dictionary<string, string>();
						typeTypeIdToOldNewRelIdsRef.Add(relType, relShipsToMap);
					}
					// Old and new ids are paired by position, the i-th old id with the i-th id in
					// the response; an old id seen twice would make Add throw.
					for (var i = 0; i <= idsOfRel.Count - 1; i++)
					{
						var currIdOld = idsOfRel[i];
						var currIdNew = newIds[i];
						relShipsToMap.Add(currIdOld, currIdNew);
						newItemOldIdToNewRelIdRef.Add(currIdOld, currIdNew);
					}
				}
			}

			#region merging
			foreach (var relTypeId in typeTypeIdToOldNewRelIdsRef.Keys)
			{
				var oldNewRelIdRef = typeTypeIdToOldNewRelIdsRef[relTypeId];

				var ti = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relTypeId.Relationship_id);
				// Old relationships of non-versionable relationship types are set to hard_fixed.
				if (!ti.Is_versionable)
				{
					SetHardFixedBehaviorForOldRelationshipsAfterCopy(relTypeId, oldNewRelIdRef);
				}

				// All new relationships get their type's default behavior.
				SetDefaultBehaviorForNewRelationships(relTypeId, oldNewRelIdRef);
			}
			#endregion

			// Every relationship type is processed, using the new source ids, so relationships on
			// the new generations point to the current related generation.
			for (var i = 0; i <= relTypeList.Count - 1; i++)
			{
				var relType = relTypeList[i];
				UpdateRelationshipToPointToIsCurrentAfterCopy(relType, oldIdsNewIds.Values.ToArray());
			}

			return newItemOldIdToNewRelIdRef;
		}

		/// <summary>
		/// Changes only the old relationships, whose ids are the map's keys, and clears their cache
		/// entries.
		/// </summary>
		private void SetHardFixedBehaviorForOldRelationshipsAfterCopy(RelationshipTypeInfo relTypeInfo, Dictionary<string, string> oldRelshipIdNewRelshipId)
		{
			//old relationships have new pointers to the new items and no need to float
			//but we should not forget about non-versionable items pointing to versionable items
			//note that we don't float versionable item to the old relationships
			//because of non-clear semantic of such "float"
			//so we just hard_fix them
			UpdateRelationshipsBehavior(relTypeInfo, oldRelshipIdNewRelshipId.Keys.ToArray(), "hard_fixed", doClearCache: true);
		}

		private void SetDefaultBehaviorForNewRelationships(RelationshipTypeInfo relTypeInfo, Dictionary<string, string> oldRelshipIdNewRelshipId)
		{
			//new relationship, also we need to specify attribute "behavior", otherwise AfterAdd can remove relationship
			UpdateRelationshipsBehavior(relTypeInfo, oldRelshipIdNewRelshipId.Values.ToArray(), relTypeInfo.Behavior, doClearCache: false);
		}

		/// <summary>
		/// Sets BEHAVIOR on every listed row of the relationship table in one UPDATE; the cache is
		/// cleared only when doClearCache is true.
		/// </summary>
		private void UpdateRelationshipsBehavior(RelationshipTypeInfo relTypeInfo, string[] idlist, string behavior, bool doClearCache)
		{
			var tableNameOfRel = InnDatabase.GetTableName(relTypeInfo);
			var relItemCriteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", idlist);
			var parameterCollection = new InnovatorDBCommandParameterCollection();
			parameterCollection.Add(relItemCriteria);
			parameterCollection.Add("@behavior", InnovatorDataType.string_, behavior);
			var sqlStr = @"
UPDATE " + tableNameOfRel + @"
SET    [BEHAVIOR] = @behavior 
WHERE  " + relItemCriteria.SqlClause;
			InnDatabase.ExecuteSQL(sqlStr, parameterCollection);
			if (doClearCache)
			{
				//we should reset cache as we change data around
				//so we nobody will get an outdated information from cache
				CCO.Cache.ClearCacheByID(string.Empty, idlist, true);
			}
		}

		/// <summary>
		/// Types without a related type, or whose related type is not versionable, have nothing to
		/// repoint.
		/// </summary>
		private void UpdateRelationshipToPointToIsCurrentAfterCopy(RelationshipTypeInfo relTypeInfo, string[] sourceItemsNewIds)
		{
			if (string.IsNullOrEmpty(relTypeInfo.Related_id) || (!CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relTypeInfo.Related_id).Is_versionable))
			{
				return;
			}

			var tableName = InnDatabase.GetTableName(relTypeInfo);
			var relatedTableName = InnDatabase.GetTableName(relTypeInfo.Related_instance_data);

			var srcItemCriteria = new ItemCriteria(CCO.ErrorLookup, tableName + ".[SOURCE_ID]", sourceItemsNewIds);
			var parameterCollection = new InnovatorDBCommandParameterCollection();
			parameterCollection.Add(srcItemCriteria);
			parameterCollection.Add("@is_current", InnovatorDataType.boolean_, "1");
			parameterCollection.Add("@fixed", InnovatorDataType.string_, "fixed");
			parameterCollection.Add("@hard_fixed", InnovatorDataType.string_, "hard_fixed");

			// Example: a relationship whose related_id is generation 2 of config C is set to C's
			// current generation. Rows with fixed or hard_fixed behavior, non-current rows and
			// rows whose source is not among the new ids are left unchanged.
			var updateSqlStr = @"
UPDATE " + tableName + @"
SET    related_id = r2$.id 
FROM   " + tableName + @"
       INNER JOIN " + relatedTableName + @" r$ 
         ON " + tableName + @".related_id = r$.id 
       INNER JOIN " + relatedTableName + @" r2$ 
         ON r$.config_id = r2$.config_id 
            AND r2$.is_current = @is_current 
WHERE  " + tableName + @".behavior <> @fixed 
       AND " + tableName + @".behavior <> @hard_fixed 
AND " + tableName + @".is_current = @is_current 
       AND " + srcItemCriteria.SqlClause;
			InnDatabase.ExecuteSQL(updateSqlStr, parameterCollection);
		}

		/// <summary>
		/// Returns the names of non-system file properties, in GetPropertiesOfTypeFile order;
		/// GetItemsToVersion reads their columns.
		/// </summary>
		private IEnumerable<string> GetNamesOfFileProperties(ItemTypeInfo itemType)
		{
			var properties = itemType.GetPropertiesOfTypeFile(CCO);
			var propertyNames = new List<string>();
			for (var i = 0; i <= properties.Count - 1; i++)
			{
				var propInfo = properties[i];
				//exclude system properties, because their values may be unique - e.g. file properties have "CHECKEDOUT_PATH" property, 
				//which must be unique
				if (!propInfo.Is_System)
				{
					propertyNames.Add(properties[i].Name);
				}
			}
			return propertyNames;
		}

		/// <summary>
		/// Inserts one new generation per row in batches and returns the old-to-new id map. New
		/// generations take the next generation numbers of their config, and major_rev moves on
		/// when the old row is in a released state.
		/// </summary>
		private Dictionary<string, string> InsertNewInstances(ItemTypeInfo itemType, ListDictionary[] versionItemsProperties, VersionItemOptions options)
		{
			var insertSqlsSb = new StringBuilder();
			var tableName = InnDatabase.GetTableName(itemType);
			var copyGenerationSql = GenerateInsertSql(itemType, options);
			var oldIdsToNewIdsRef = new Dictionary<string, string>(versionItemsProperties.Length); //old id => new id
			var parameterCollection = new InnovatorDBCommandParameterCollection();
			var configIdToNextGeneration = new Dictionary<string, int>(versionItemsProperties.Length);
			var conn = CCO.DB.InnDatabase;

			for (var i = 0; i <= versionItemsProperties.Length - 1; i++) //perform copy generation
			{
				var props = versionItemsProperties[i];
				var id = Conversions.ToString(props["id"]);
				//here logic is:
				//if really the non-released item was versioned we use old_gen+1
				//if this is item with released state - no need to increment version
				var newId = CCO.Utilities.NewId();
				oldIdsToNewIdsRef[id] = newId;

				var configId = Conversions.ToString(props["config_id"]);
				var majorRev = Conversions.ToString(props["major_rev"]);
				var currentState = Conversions.ToString(props["current_state"]);
				var id_param_name = conn.GetUniqueParameterName(tableName, "id", parameterCollection);
				var new_id_param_name = conn.GetUniqueParameterName(tableName, "new_id", parameterCollection);
				var major_rev_param_name = conn.GetUniqueParameterName(tableName, "major_rev", parameterCollection);
				var generation_param_name = conn.GetUniqueParameterName(tableName, "generation", parameterCollection);

				// The counter runs per config, so rows sharing a config get consecutive
				// generations: with max_generation 3, two rows get 4 and 5.
				if (!configIdToNextGeneration.TryGetValue(configId, out var configMaxGeneration))
				{
					configMaxGeneration = Conversions.ToInteger(props["max_generation"]);
				}

				configMaxGeneration++;
				configIdToNextGeneration[configId] = configMaxGeneration;

				// major_rev moves only when the row has a state, the type has a revision sequence
				// and that state is released; otherwise the old value is copied.
				if (!string.IsNullOrEmpty(currentState) && !string.IsNullOrEmpty(itemType.Revisions))
				{
					var lcs = CCO.Cache.GetLCSFromCache_New(currentState);

					if (lcs != null && lcs.Set_is_released)
					{
						majorRev = CCO.Utilities.GetNextRevision(itemType, majorRev);
					}
				}

				parameterCollection.Add(id_param_name, InnovatorDataType.item_, id);
				parameterCollection.Add(new_id_param_name, InnovatorDataType.item_, newId);
				parameterCollection.Add(generation_param_name, InnovatorDataType.integer_, configMaxGeneration);
				parameterCollection.Add(major_rev_param_name, InnovatorDataType.string_, majorRev);
				var parlist = new List<string>();
				parlist.Add(new_id_param_name);
				parlist.Add(generation_param_name);
				parlist.Add(major_rev_param_name);
				parlist.Add(id_param_name);
				// parlist follows the template's placeholder order: {0} new id, {1} generation,
				// {2} major_rev, {3} old id.
				insertSqlsSb.AppendFormat(CultureInfo.InvariantCulture, copyGenerationSql, parlist.ToArray());

				// Each row adds four parameters, so a batch runs once it exceeds 1500, at 376 rows
				// or 1504 parameters; ExecuteInsertSql then adds two more.
				if (parameterCollection.Count > 1500)
				{
					//It is to avoid ODBC call failed error if more than 2100.
					ExecuteInsertSql(insertSqlsSb, parameterCollection);

					//reset vars
					insertSqlsSb = new StringBuilder();
					parameterCollection.Clear();
				}
			}
			// Runs the last partial batch; ExecuteInsertSql returns at once when the builder is
			// empty.
			ExecuteInsertSql(insertSqlsSb, parameterCollection);

			//Since we have added new generations as non-current we should recalculate, which one to set as current
			//by item (cycle above is by generation)

			var idlist = new List<string>(oldIdsToNewIdsRef.Count * 2);
			// Old and new ids go into one criteria, so the maximum generation of each config is
			// taken over both.
			idlist.AddRange(oldIdsToNewIdsRef.Keys.ToArray());
			idlist.AddRange(oldIdsToNewIdsRef.Values.ToArray());

			var itemIdCriteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", idlist);
			parameterCollection.Clear();
			parameterCollection.Add(itemIdCriteria);

			const string SQL_SET_IS_CURRENT = @"
WITH cte(config_id, max_generation) 
     AS (SELECT config_id, 
                MAX(generation) 
         FROM   {0} 
         WHERE  {1} 
         GROUP  BY CONFIG_ID) 
UPDATE {0}
SET    IS_CURRENT = 1, [ARAS:UNIQUENESS_HELPER] = NULL 
FROM   {0} AS t1 
       JOIN cte 
         ON t1.CONFIG_ID = cte.config_id 
            AND t1.GENERATION = cte.max_generation ";
			// The update sets IS_CURRENT to 1 on the highest-generation row of each config and
			// clears its uniqueness helper.
			var sqlStr = String.Format(CultureInfo.InvariantCulture, SQL_SET_IS_CURRENT, tableName, itemIdCriteria.SqlClause);
			InnDatabase.ExecuteSQL(sqlStr, parameterCollection);
			return oldIdsToNewIdsRef;
		}

		/// <summary>
		/// Runs one batch of inserts with the two shared parameters added; an empty batch does
		/// nothing.
		/// </summary>
		private void ExecuteInsertSql(StringBuilder insertSqlsSb, InnovatorDBCommandParameterCollection pars)
		{
			if (insertSqlsSb.Length == 0)
			{
				return;
			}
			// These are added on every call because the caller clears the collection between
			// batches.
			pars.Add("@db_null", InnovatorDataType.date_, System.DBNull.Value);
			pars.Add("@userID", InnovatorDataType.item_, CCO.Variables.GetUserID());

			try
			{
				// The finally block ends the secured-user mode even when the SQL throws.
				InnDatabase.BeginExecuteAsSecuredUser(); //we to change user profile to real dbuser for including __innovatorsecuritypolicy
				InnDatabase.ExecuteSQL(insertSqlsSb.ToString(), pars);
			}
			finally
			{
				InnDatabase.StopExecuteAsSecuredUser(); //return back user to the regular one
			}
		}

		/// <summary>
		/// For an idlist criteria the rows are returned in the order the ids appear in the
		/// parameter value. An id with no matching row is left out of the result.
		/// </summary>
		private static ListDictionary[] OrderVersionItemsProperties(ListDictionary[] container, ItemCriteria itemCriteria)
		{
			// Non-idlist criteria return the rows in database order.
			if (ItemCriteriaType.Idlist != itemCriteria.CriteriaType)
			{
				return container;
			}

			//if currently processed item is not in the idlist (non-null item_id) we need to set item id before performing the operation
			//this highly depends on correct order in which we go over each item in idlist
			//ref: Function GetItemsToVersion

			var orderedIds = itemCriteria.ParamValue.Split(Conversions.ToChar(","));
			var result = new List<ListDictionary>(orderedIds.Length);

			for (var i = 0; i <= orderedIds.Length - 1; i++)
			{
				var currSearchId = orderedIds[i];
				// Linear scan for each id, so the cost is ids times rows; an id listed twice adds
				// its row twice.
				for (var j = 0; j <= container.Length - 1; j++)
				{
					var currContext = container[j];
					if (string.Equals(currSearchId, Conversions.ToString(currContext["id"]), StringComparison.Ordinal))
					{
						result.Add(currContext);
						break;
					}
				}
			}

			return result.ToArray();
		}

		/// <summary>
		/// Forwards to the options overload with a new VersionItemOptions.
		/// </summary>
		internal void VersionItem(XmlDocument itemDom, XmlDocument responseDom)
		{
			VersionItem(itemDom, new VersionItemOptions(), responseDom);
		}

		/// <summary>
		/// A version_do_unlock of "1" gives true, any other non-empty value gives false, and an
		/// empty or missing attribute falls back to the type's UnlockOldInstanceOnVersion.
		/// </summary>
		private static bool GetVersionDoUnlockValue(ItemTypeInfo itemType, XmlElement item)
		{
			var versionDoUnlock = item.GetAttribute("version_do_unlock");
			var retval = itemType.UnlockOldInstanceOnVersion;
			if (!string.IsNullOrEmpty(versionDoUnlock))
			{
				retval = string.Equals(versionDoUnlock, "1", StringComparison.Ordinal);
			}
			return retval;
		}

		/// <summary>
		/// Sets IS_CURRENT to 0 and the uniqueness helper to the row's own ID on every listed row,
		/// undoing what the is-current update in InsertNewInstances sets.
		/// </summary>
		private void ResetIsCurrentFlagOnAllGenerations(ItemTypeInfo itemType, string[] idlist)
		{
			var itemIdCriteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", idlist);
			var sqlStr = "UPDATE " + InnDatabase.GetTableName(itemType) + "\r\n" + "SET    [IS_CURRENT] = @is_current, [ARAS:UNIQUENESS_HELPER] = [ID] " + "\r\n" + "WHERE  " + itemIdCriteria.SqlClause;
			var parameterCollection = new InnovatorDBCommandParameterCollection(itemIdCriteria);
			parameterCollection.Add("@is_current", InnovatorDataType.boolean_, 0);
			InnDatabase.ExecuteSQL(sqlStr, parameterCollection);
		}

		#endregion

		#region IVersionItem implementation

		/// <summary>
		/// The interface's arrays are passed as IList, so this runs the SQL pass and then the AML
		/// pass.
		/// </summary>
		void IVersionItem.FloatItems(ItemTypeInfo versionedItemType, ItemTypeInfo itemTypeToFloat, string[] propertiesToUpdate, string[] allGenerationsIds, string[] idsToUpdate)
		{
			FloatItems(versionedItemType, itemTypeToFloat, propertiesToUpdate,
			           allGenerationsIds, idsToUpdate);
		}

		#endregion
	}
}
