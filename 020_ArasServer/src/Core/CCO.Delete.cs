/*
 * Removes items from the database together with the data that depends on them, and stages the
 * matching vault file removals. A request comes in through DeleteItem, DeleteItemInternal or
 * PurgeItem. For versionable types, each id is first expanded to every generation that shares its
 * CONFIG_ID. PurgeItem then checks locks, lets the type's OnDelete handler take over, cancels open
 * workflow processes and runs PurgeItem_Implementation on each id twice: a Validate pass that
 * records ids and checks permissions, then a Delete pass that detaches references and deletes
 * rows. _itemsToDeleteIDs is the shared set of ids in the current deletion, and the three file
 * dictionaries hold per-vault batches that DeletePhysicalFiles, ConfirmDeleteFiles and
 * RestoreDeletedFiles send later.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Xml;
using System.Text;
using System.Globalization;
using Aras.Server.Core;
using Aras.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
namespace Aras.Server.Core
{
	/// <summary>
	/// State lives in instance dictionaries and builds up across calls on the same instance. The
	/// file dictionaries are never cleared here, so every File deleted through one instance adds to
	/// the batches sent by DeletePhysicalFiles.
	/// </summary>
	internal class Delete : CCProxy, IDelete
	{
		#region Private members
		/// <summary>
		/// Holds every id whose row the Delete pass actually removed. Only the keys matter: each
		/// value is stored as null near the end of PurgeItem_Implementation, and repeated ids just
		/// overwrite the same entry.
		/// </summary>
		internal Dictionary<string, string> AllDeletedIds = new Dictionary<string, string>();
		/// <summary>
		/// Maps a vault path, as returned by GetAllFileVaults, to a map of file id to file name.
		/// AddFileToDelete fills it when a File item is deleted, and DeletePhysicalFiles reads it
		/// to build one batch per vault.
		/// </summary>
		private readonly Dictionary<string, Dictionary<string, string>> _files2DeleteDict = new Dictionary<string, Dictionary<string, string>>();
		/// <summary>
		/// Maps a vault key to an enveloped RestoreFile batch. The entry is added before that
		/// vault's PrepareDeleteFile request is sent, so RestoreDeletedFiles also covers the vault
		/// whose preparation failed.
		/// </summary>
		private readonly Dictionary<string, string> _preDeleteFilesDict = new Dictionary<string, string>();
		/// <summary>
		/// Maps a vault key to an enveloped ConfirmDeleteFile batch. An entry is added only after
		/// that vault's PrepareDeleteFile response carried no fault.
		/// </summary>
		private readonly Dictionary<string, string> _confirmDeleteFilesDict = new Dictionary<string, string>();
		/// <summary>
		/// Keys are the ids claimed by the current deletion. For a dependent related item, the list
		/// holds the ids of relationships visited that point to it. The set is null between
		/// top-level PurgeItem iterations and is created there. PurgeItem_Implementation uses it
		/// without a null check, so it must exist before the Validate pass starts.
		/// </summary>
		private Dictionary<string, List<string>> _itemsToDeleteIDs;
		#endregion

		public Delete(CallContext callContext)
			: base(callContext)
		{
		}

		/// <summary>
		/// Finds workflow processes linked through WORKFLOW rows whose SOURCE_ID is one of the
		/// given items and whose state is neither Closed nor Cancelled. All of them are promoted to
		/// Cancelled in a single call. Nothing is promoted when no such process exists.
		/// </summary>
		private void PurgeItem_CancellWorkflowProcesses(string[] idsToDelete)
		{
			var itemCriteria = new ItemCriteria(CCO.ErrorLookup, "w.[SOURCE_ID]", idsToDelete);
			string sqlText = "SELECT wp.[ID] \r\n" +
							 "FROM   " + InnDatabase.GetTableName("WORKFLOW_PROCESS") + " wp \r\n" +
							 "       INNER JOIN " + InnDatabase.GetTableName("WORKFLOW") + " w \r\n" +
							 "         ON w.RELATED_ID = wp.ID \r\n" +
							 "WHERE  wp.[STATE] <> @closed \r\n" +
							 "       AND wp.[STATE] <> @cancelled \r\n" +
							 "       AND " + itemCriteria.SqlClause;

			var cmdPars = new InnovatorDBCommandParameterCollection();
			cmdPars.Add(itemCriteria);
			cmdPars.Add("@closed", InnovatorDataType.string_, "Closed");
			cmdPars.Add("@cancelled", InnovatorDataType.string_, "Cancelled");

			var rs = InnDatabase.ExecuteSelectCommand(sqlText, cmdPars);
			if(!rs.Eof)
			{
				// The array is sized from RowsNumber up front. Each iteration reads the current
				// row and then advances the cursor.
				var workflows2Promote = new string[rs.RowsNumber];
				for (int i = 0; i <= (rs.RowsNumber - 1); i++)
				{
					workflows2Promote[i] = Conversions.ToString(rs["id"]);
					rs.MoveNext();
				}
				CCO.LifeCycle.PromoteItem("Workflow Process", workflows2Promote, "Cancelled", null);
			}
		}

		/// <summary>
		/// Returns array with ids of items deletion whose is available and 
		/// raise error if delete of given item is prohibited because some of
		/// items is locked by user other than current one.
		/// </summary>
		internal string[] PurgeItem_CheckLockStatusOnItemsToDelete(ItemTypeInfo itemType, ItemCriteria itemCriteria)
		{
			const string columnNameForId = "id";
			const string columnNameForLockedBy = "locked_by_id";
			var checkLockStatusSQL = " SELECT [ID], \n" +
									 "        [LOCKED_BY_ID] \n" +
									 " FROM   " + InnDatabase.GetTableName(itemType) +
									 " WHERE  ";

			// The criteria object supplies both the bound parameter values and the SQL clause
			// appended to the WHERE below.
			var cmdPars = new InnovatorDBCommandParameterCollection(itemCriteria);
			checkLockStatusSQL += itemCriteria.SqlClause;

			var rs = InnDatabase.ExecuteSelectCommand(checkLockStatusSQL, cmdPars);
			// An empty result means none of the requested items exist. Returning null makes
			// PurgeItem answer Ok without doing any work.
			if(rs.Eof)
			{
				return null;
			}

			var idList = new string[rs.RowsNumber];

			for(int i = 0; i <= rs.RowsNumber - 1; i++)
			{
				var itemId = Conversions.ToString(rs[columnNameForId]);
				// The default argument turns a missing lock into an empty string, so unlocked
				// items pass the check below.
				var itemLockedBy = Conversions.ToString(rs[columnNameForLockedBy, ""]);
				// Items locked by the current user also pass. The first item locked by anyone else
				// throws before any row is touched, so the whole request fails rather than
				// deleting part of the list.
				if(!string.IsNullOrEmpty(itemLockedBy) && 
					!string.Equals(itemLockedBy, CCO.Variables.GetUserID()))
				{
					throw ItemIsLockedBySomeoneElseException.Create(CCO.ErrorLookup,
						new FailedItemDetails(itemType.Name, CriteriaType.Id, itemId));
				}
				idList[i] = itemId;
				rs.MoveNext();
			}
			return idList;
		}

		/// <summary>
		/// Top-level driver for one request. The order matters: locks are checked before the
		/// OnDelete handler runs, and a handler returning true replaces the default deletion and
		/// ends the call here. Workflow cancellation and, for users, preference removal both happen
		/// before any row is purged.
		/// </summary>
		internal void PurgeItem(ItemTypeInfo itemType, ItemCriteria itemCriteria, XmlDocument inDom, XmlDocument outDom, bool isActionDelete)
		{
			var idList = PurgeItem_CheckLockStatusOnItemsToDelete(itemType, itemCriteria);
			if(idList == null)
			{
				CCO.XML.MakeResponseMessage(outDom, "Ok");
				return;
			}

			var itemTypeName = itemType.Name;
			if(inDom == null)
			{
				// Callers such as DeletePreferences pass no request document. A minimal Item
				// carrying the idlist is built so that event handlers and
				// PurgeItem_Implementation, which reads the request item, have one to work with.
				inDom = XML.CreateNewXMLDocument("<Item type='" + itemTypeName + "' idlist='" + String.Join(",", idList) + "' />");
			}
			if(itemType.OnDelete(CCO.ServerEvents, inDom, outDom))
			{
				return;
			}

			PurgeItem_CancellWorkflowProcesses(idList);

			// Deleting a User also purges the Preference items that belong to each of the user's
			// alias identities, through a nested PurgeItem call.
			if(string.Equals(itemType.Name, CCO.ItemTypes.User.Name, StringComparison.Ordinal))
			{
				DeletePreferences(idList, outDom);
			}

			for(int i = 0; i < idList.Length; i++)
			{
				var id = idList[i];

				// Marks the iteration that created the id set. That iteration deletes package
				// elements for the ids it gathered and then resets the set, so the next id starts
				// fresh. If the set already existed on entry, ids are added to it and the cleanup
				// is left to the code that created it.
				bool initializeItemCollections = false;
				if(_itemsToDeleteIDs == null)
				{
					_itemsToDeleteIDs = new Dictionary<string, List<string>>();
					initializeItemCollections = true;
				}
				// The Validate pass for this id, and everything it reaches, finishes before the
				// Delete pass starts. The Delete pass therefore sees every id claimed by this
				// deletion when it decides whether a reference blocks the deletion or can be set
				// to NULL.
				PurgeItem_Implementation(itemType, id, inDom, outDom, "", "", PurgeItemMode.Validate, isActionDelete);
				PurgeItem_Implementation(itemType, id, inDom, outDom, "", "", PurgeItemMode.Delete, isActionDelete);
				if(initializeItemCollections)
				{
					// Removes the package element rows of every id gathered for this item before
					// the set is discarded.
					DeletePackageElements();
					_itemsToDeleteIDs = null;
				}
			}
			// A final sweep for a set that existed before the loop. When each iteration reset the
			// set itself, the set is null here and the call does nothing.
			DeletePackageElements();
		}
		
		/// <summary>
		/// Deletes, in one statement, the PACKAGEELEMENT rows whose ELEMENT_ID is any key in
		/// _itemsToDeleteIDs, including ids that were only recorded in Validate mode. It does
		/// nothing when the set is null or empty.
		/// </summary>
		private void DeletePackageElements()
		{
			if(_itemsToDeleteIDs == null || _itemsToDeleteIDs.Count == 0)
				return;

			var packageElementItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "PACKAGEELEMENT");
			var criteria = new ItemCriteria(CCO.ErrorLookup, "[ELEMENT_ID]", _itemsToDeleteIDs.Keys.ToArray());
			var cmdPars = new InnovatorDBCommandParameterCollection(criteria);
			var sql = " DELETE FROM " + InnDatabase.GetTableName(packageElementItemType) + " WHERE " + criteria.SqlClause;
			InnDatabase.ExecuteSQL(sql, cmdPars);
		}

		/// <summary>
		/// Resolves the item type and an [ID] criteria from the request's item node, then delegates
		/// to the criteria overload.
		/// </summary>
		internal void PurgeItem(XmlDocument inDom, XmlDocument outDom, bool isActionDelete)
		{
			var dataItemNode = CCO.XML.GetNotNullRequestItem(inDom);
			var itemType = CCO.Cache.GetItemTypeFromCache(dataItemNode);
			var itemCriteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", dataItemNode);

			PurgeItem(itemType, itemCriteria, inDom, outDom, isActionDelete);
		}

		/// <summary>
		/// For each user id, collects the ids returned by GetAliasIdentitiesCollection and purges
		/// the Preference items whose IDENTITY_ID matches any of them. A fault left in outDom by
		/// the nested purge is raised as an exception, which stops at the first failing user.
		/// </summary>
		private void DeletePreferences(IEnumerable<string> idlist, XmlDocument outDom)
		{
			ItemTypeInfo prefItemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Preference");

			foreach(var itemId in idlist)
			{
				var idenyIds = Security.Permissions.GetAliasIdentitiesCollection(InnDatabase, itemId);

				var criteria = new ItemCriteria(CCO.ErrorLookup, "[IDENTITY_ID]", idenyIds);
				// inDom is null, so the nested PurgeItem builds its own request. Passing true for
				// isActionDelete means a versionable Preference would not get an earlier
				// generation promoted to current.
				PurgeItem(prefItemType, criteria, null, outDom, true);

				if (XML.HasAnyFault(outDom))
				{
					throw new InnovatorServerException(outDom);
				}
			}
		}

		/// <summary>
		/// Throws if the item identified by itemType, id is referenced by an item that is not being deleted; otherwise returns false.
		/// </summary>
		private bool IsItemUsedSomewhere(InnovatorDatabase connection, ItemTypeInfo itemType, string id, ref Dictionary<string, List<string>> itemsToDeleteIDs)
		{
			string itemTypeName = itemType.Name;

			InnovatorDatabase mainConn = InnDatabase, conn = connection;
			// Lists the properties of any item type whose data source is one of this type's
			// possible ids. Each row gives the property name, the owning type's name, its
			// instance_data and its implementation_type.
			IInnovatorDataSet propsRs = 
				WhereUsed.GetPropertiesByDataSource(conn, ", i.[NAME] AS [ITEMTYPENAME]", 
				itemType.PossibleIDsInPropertyDataSource, CCO.ErrorLookup);
			InnovatorDBCommandParameterCollection cmdParameters = new InnovatorDBCommandParameterCollection();
			cmdParameters.Add("@id", InnovatorDataType.item_, id);
			// Groups the referencing properties by the owning type's name, so each type needs only
			// one SELECT with its conditions joined by OR.
			var dictPurged = new Dictionary<string, ItemForPurge>(propsRs.RowsNumber);
			ItemForPurge itemForPurge = null;

			while(!propsRs.Eof)
			{
				string itemType2Name = Conversions.ToString(propsRs["ITEMTYPENAME"]);
				// A federated type whose table does not exist in this database has no table to
				// query, so its properties are skipped.
				if(string.Equals("federated", Conversions.ToString(propsRs["implementation_type"]), StringComparison.Ordinal) &&
					!conn.TableExists(Conversions.ToString(propsRs["instance_data"])))
				{
					propsRs.MoveNext();
					continue;
				}

				if(!dictPurged.TryGetValue(itemType2Name, out itemForPurge))
				{
					itemForPurge = new ItemForPurge(Conversions.ToString(propsRs["INSTANCE_DATA"]));
					dictPurged.Add(itemType2Name, itemForPurge);
				}
				itemForPurge.Props.Add(Conversions.ToString(propsRs["PROP_NAME"]));
				propsRs.MoveNext();
			}

			// Builds one UNION ALL query with a branch per referencing type, of the form SELECT
			// id, @itN FROM table WHERE p1 = @id OR p2 = @id. Each @itN is bound to the type name,
			// so every result row carries the name of the type it came from. Example: Part with
			// properties a and b and Doc with property c give two branches, with @it0 = 'Part' and
			// @it1 = 'Doc'.
			int counter = 0;
			var sbText = new StringBuilder(60000);
			foreach(var kv in dictPurged)
			{
				var itemTypeName2 = kv.Key;
				itemForPurge = kv.Value;
				var propsList = itemForPurge.Props;
				string idAlias = "@it" + counter.ToString(CultureInfo.InvariantCulture);
				if(counter > 0)
				{
					sbText.Append("\r\n");
					sbText.Append("UNION ALL ");
					sbText.Append("\r\n");
				}
				sbText.Append("SELECT id, ");
				sbText.Append(idAlias);
				sbText.Append("\r\n");
				sbText.Append("FROM ");
				sbText.Append(mainConn.GetTableName(itemForPurge.InstanceData));
				sbText.Append("\r\n");
				sbText.Append("WHERE ");
				for(int j = 0; j <= propsList.Count - 1; j++)
				{
					if(j > 0)
					{
						sbText.Append(" OR ");
					}
					sbText.Append(propsList[j]);
					sbText.Append(" = @id");
				}
				cmdParameters.Add(idAlias, InnovatorDataType.string_, itemTypeName2);
				counter++;
			}

			// When no property can reference this type, no query is run and the item counts as
			// unused.
			if(dictPurged.Count > 0)
			{
				IInnovatorDataSet foundItemsRs = mainConn.ExecuteSelectCommand(sbText.ToString(), cmdParameters);
				while(!foundItemsRs.Eof)
				{
					string itemId2 = Conversions.ToString(foundItemsRs[0]);
					// Referencing rows that are themselves part of this deletion are ignored. Only
					// rows that will survive can block the deletion.
					if(!itemsToDeleteIDs.ContainsKey(itemId2))
					{
						// Column 1 holds the type name bound to @itN, which is also the key into
						// dictPurged.
						string idAlias2 = Conversions.ToString(foundItemsRs[1]);
						itemForPurge = dictPurged[idAlias2];
						var propsList = itemForPurge.Props;
						// The shared parameter collection is cleared and rebound to the
						// referencing row's id for a per-row detail query.
						cmdParameters.Clear();
						cmdParameters.Add("@id", InnovatorDataType.item_, itemId2);
						var rs =
							mainConn.ExecuteSelectCommand("select id, keyed_name, "
								+ string.Join(",", propsList)
									+ " from " + mainConn.GetTableName(dictPurged[Conversions.ToString(foundItemsRs[1])].InstanceData)
										+ " where id = @id", cmdParameters);
						// The union matched on any of the OR'd properties, so each property is
						// compared with the deleted id to find the exact one. The first match
						// throws a fault naming the referencing type, the property and the row's
						// keyed_name.
						for(int i = 0; i < propsList.Count; i++)
						{
							if(!string.Equals(id, Conversions.ToString(rs[propsList[i], null]), StringComparison.Ordinal))
							{
								continue;
							}
							
							var xFault = XML.CreateNewXMLDocument();
							XML.SetErrorMessage(xFault, FaultCodes.DeleteItem_ItemIsUsed,
								CCO.ErrorLookup.Lookup("PurgeItemEx2_FailedDeleteIsUsed4params", itemTypeName, idAlias2, propsList[i], Conversions.ToString(rs["keyed_name"])),
									"ItemMethods: PurgeItemEx2: " + itemTypeName + " cannot be deleted. It is used in " +
										idAlias2 + "." + propsList[i] + " " + Conversions.ToString(rs["keyed_name"]));
							throw new InnovatorServerException(xFault);
						}
					}
					foundItemsRs.MoveNext();
				}
			}
			
			// Reached only when no surviving row references the item.
			return false;
		}

		/// <summary>
		/// Describes one referencing item type: its instance_data table and the names of its
		/// properties that can hold the deleted id.
		/// </summary>
		private class ItemForPurge
		{
			internal readonly string InstanceData;

			internal readonly List<string> Props = new List<string>();

			internal ItemForPurge(string instanceData)
			{
				InstanceData = instanceData;
			}
		}

		/// <summary>
		/// Returns the ids of forms linked to the given item type through View rows, where
		/// SOURCE_ID is the item type and RELATED_ID is the form. A form that a View row of any
		/// other item type also links to is left out, so shared forms survive.
		/// </summary>
		private List<string> GetFormIdsToDelete(IInnovatorDatabase connection, string itemTypeId)
		{
			var result = new List<string>();
			string viewTableName = InnDatabase.GetTableName("Form");
			string relationshipTableName = InnDatabase.GetTableName("View");

			//exclude forms which are also referenced by views of other item types
			string formIdsFilter = " SELECT [RELATED_ID]  FROM " + relationshipTableName + " WHERE [SOURCE_ID]=@id";
			string filterDefaultFormsIds = " SELECT [RELATED_ID]  FROM " + relationshipTableName 
				+ " WHERE [SOURCE_ID] <> @id "
				+ " AND [RELATED_ID] IN (" + formIdsFilter + ")";
			string sqlText = " SELECT [ID]  FROM " + viewTableName
				+ " WHERE [ID] IN (" + formIdsFilter + ") "
				+ " AND [ID] NOT IN ("
				+ filterDefaultFormsIds
				+ ")";
			var cmdPars = new InnovatorDBCommandParameterCollection();

			cmdPars.Add("@id", InnovatorDataType.item_, itemTypeId);
			var rs = connection.ExecuteSelectCommand(sqlText, cmdPars);
			while(!rs.Eof)
			{
				// A null id is read as an empty string.
				result.Add(Conversions.ToString(rs[0, ""]));
				rs.MoveNext();
			}
			return result;
		}

		/// <summary>
		/// Recursive worker for one item id. In Validate mode it records the id, checks can_delete
		/// for top-level items and clears history for ItemTypes. In Delete mode it fires
		/// OnBeforeDelete, rejects the item if a surviving item still references it, sets to NULL
		/// the references held by relationships being deleted, deletes the row and fires
		/// onAfterDelete. parentId is the id of the item that led here (empty at the top), and
		/// relatedId is the related_id of a relationship being descended into.
		/// </summary>
		private void PurgeItem_Implementation(ItemTypeInfo itemType, string id, XmlDocument inDom, XmlDocument outDom, string parentId, string relatedId, PurgeItemMode mode, bool isActionDelete)
		{
			// An empty id means there is nothing to delete, but the response is still Ok.
			if(string.IsNullOrEmpty(id))
			{
				MakeResponseMessage(outDom, "Ok");
				return;
			}

			string itemTypeName = itemType.Name;
			string itemTypeId = itemType.Id;
			// A RelationshipType row owns a generated ItemType, found through Relationship_id.
			// That ItemType is purged afterwards unless the request sets preserveItemType.
			bool isNameCollectionsItemType = string.Equals(itemTypeName, "RelationshipType", StringComparison.Ordinal);
			string instanceData = InnDatabase.GetTableName(itemType.Instance_data);
			bool isVersionable = itemType.Is_versionable;
			bool isRelationship = itemType.Is_relationship;
			InnovatorDatabase conn = InnDatabase;
			IInnovatorDataSet rs = null;
			string sqlText = null;
			var cmdPars = new InnovatorDBCommandParameterCollection();

			if(mode == PurgeItemMode.Validate)
			{
				// Marks the id as going away; the reference checks in Delete mode skip marked ids.
				// A repeat visit keeps the list that already exists.
				if(!_itemsToDeleteIDs.ContainsKey(id))
				{
					_itemsToDeleteIDs.Add(id, new List<string>());
				}

				// Permission is checked only for items reached directly. Dependents reached
				// through a parent are not checked separately.
				if(string.IsNullOrEmpty(parentId))
				{
					CCO.Permissions.CheckPermissions(itemType, new[] { id }, PermissionType.can_delete);
				}

				//"Allowed Permission" which is empty outside of permission and we should handle it
				if(string.Equals(itemTypeName, "Allowed Permission", StringComparison.Ordinal))
				{
					// An Allowed Permission row also queues its owning Permission (SOURCE_ID) for
					// a check in the transaction.
					sqlText = "\r\nSELECT [SOURCE_ID] " +
					"\r\nFROM   " + InnDatabase.GetTableName("ALLOWED_PERMISSION") +
					"\r\nWHERE  [ID] = @id ";
					cmdPars.Add("@id", InnovatorDataType.item_, id);
					rs = conn.ExecuteSelectCommand(sqlText, cmdPars);
					var permId = Conversions.ToString(rs["source_id"]);
					CCO.Transaction.TransactionAddPermissionToCheckInternal(permId, "0");
				}
			}

			//Only for itemTypes we need to remove all forms available for itemType.
			List<string> listFormIDs = null;
			// Form ids are collected in both passes, before this call deletes anything. They are
			// purged after this item near the end of the method.
			if(string.Equals(itemTypeName, CCO.ItemTypes.ItemType.Name, StringComparison.Ordinal))
			{
				listFormIDs = GetFormIdsToDelete(conn, id);
			}

			RelTypesList usedasRelTypes = null;
			RelationshipTypeInfo usedasRelTypeInfo = null;
			if(mode == PurgeItemMode.Delete)
			{
				// Cached copies are dropped before the deletion and again once the row is gone.
				CCO.Cache.ClearCachedItemInternal(itemTypeName, id);

				XmlProxy.MakeBorders(outDom);

				// Narrows the request item to this single id, removing where and idlist, so
				// OnBeforeDelete handlers see one item.
				XmlElement curDataItemNode = CCO.XML.GetNotNullRequestItem(inDom);
				curDataItemNode.SetAttribute("id", id);
				curDataItemNode.RemoveAttribute("where");
				curDataItemNode.RemoveAttribute("idlist");
				CCO.ServerEvents.OnBeforeDelete(itemType, inDom, new[]{id});

				// IsItemUsedSomewhere throws when a surviving item references this one.
				if(IsItemUsedSomewhere(CCO.DB.InnDatabase, itemType, id, ref _itemsToDeleteIDs))
				{
					return;
				}

				// Deleting a File only stages the vault removal here. The vaults are contacted
				// later through DeletePhysicalFiles.
				if(string.Equals(itemTypeName, "File", StringComparison.Ordinal))
				{
					AddFileToDelete(id);
				}

				// A Sequence or List is referenced through a property's DATA_SOURCE. Any property
				// other than the five excluded names that uses it and belongs to an item type
				// outside this deletion blocks the deletion.
				if(string.Equals(itemTypeName, "Sequence", StringComparison.Ordinal) ||
					string.Equals(itemTypeName, "List", StringComparison.Ordinal))
				{
					sqlText = "\r\nSELECT p.[NAME] AS [PROP_NAME], " +
						"\r\n       i.[NAME] AS [ITEMTYPENAME], " +
						"\r\n       i.[INSTANCE_DATA], " +
						"\r\n       p.[DATA_TYPE], " +
						"\r\n       i.[ID]   AS [IT_ID] " +
						"\r\nFROM   " + InnDatabase.GetTableName("Property") + " AS p, " +
						"\r\n       " + InnDatabase.GetTableName("ItemType") + " AS i " +
						"\r\nWHERE  p.[DATA_SOURCE] = @id " +
						"\r\n       AND i.[ID] = p.[SOURCE_ID] " +
						"\r\n       AND p.[NAME] NOT IN( @name1, @name2, @name3, @name4, @name5 ) ";
					cmdPars.Clear();
					cmdPars.Add("@id", InnovatorDataType.item_, id);
					cmdPars.Add("@name1", InnovatorDataType.string_, "source_id");
					cmdPars.Add("@name2", InnovatorDataType.string_, "related_id");
					cmdPars.Add("@name3", InnovatorDataType.string_, "propertytype_id");
					cmdPars.Add("@name4", InnovatorDataType.string_, "id");
					cmdPars.Add("@name5", InnovatorDataType.string_, "config_id");
					
					rs = conn.ExecuteSelectCommand(sqlText, cmdPars);
					while(!rs.Eof)
					{
						// rs[1] is the owning item type's name and rs[0] the property name,
						// following the SELECT order.
						if(!_itemsToDeleteIDs.ContainsKey(Conversions.ToString(rs["it_id"])))
						{
							string msg = CCO.ErrorLookup.Lookup("PurgeItemEx2_FailedDeleteIsUsed3Params", itemTypeName, (string)rs[1], (string)rs[0]);
							XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault,
								msg,
									"ItemMethods: PurgeItemEx2: " + itemTypeName + " cannot be deleted. It is used in " +
										(string)rs[1] + "." + (string)rs[0]);
							throw new InnovatorServerException(outDom);
						}
						rs.MoveNext();
					}
				}

				// For each id that can appear as a data source for this type, scans the
				// relationship types that use it for rows whose RELATED_ID is this item.
				var possibleIdsInPropertyDataSource = itemType.PossibleIDsInPropertyDataSource;
				cmdPars.Clear();
				cmdPars.Add("@id", InnovatorDataType.item_, id);
				foreach(string possibleIdInPropertyDataSource in possibleIdsInPropertyDataSource)
				{
					usedasRelTypes = CCO.Cache.GetUsedasRelTypesListFromCache(possibleIdInPropertyDataSource);

					if(usedasRelTypes != null && usedasRelTypes.Count > 0)
					{
						string[] arr_sqlText = new string[usedasRelTypes.Count];
						for(int i = 0; i <= usedasRelTypes.Count - 1; i++)
						{
							usedasRelTypeInfo = usedasRelTypes[i];
							// Parameter names come from the relationship name, with spaces turned
							// into underscores, and from its table name; for example "Part BOM"
							// gives @used_as_rel_name_Part_BOM. cmdPars is shared and not cleared
							// inside the loop, so the null checks keep a name from being added
							// twice across data-source ids.
							var relTypeName = "@used_as_rel_name_" + usedasRelTypeInfo.Name.Replace(" ", "_");
							var relTypeInstanceData = "@used_as_rel_table_name_" + usedasRelTypeInfo.Instance_data;

							if(cmdPars[relTypeName] == null)
							{
								cmdPars.Add(relTypeName, InnovatorDataType.string_, usedasRelTypeInfo.Name);
							}
							if(cmdPars[relTypeInstanceData] == null)
							{
								cmdPars.Add(relTypeInstanceData, InnovatorDataType.string_, usedasRelTypeInfo.Instance_data);
							}

							// Each branch returns the relationship type name and its table name as
							// constant columns, so the loop below knows which table to update.
							arr_sqlText[i] = " SELECT "
								+ relTypeName
								+ " AS [RELTYPENAME], [ID], [KEYED_NAME], "
								+ relTypeInstanceData
								+ " AS [RELTABLENAME]  FROM "
								+ InnDatabase.GetTableName(usedasRelTypeInfo.Instance_data)
								+ " WHERE [RELATED_ID]=@id ";
						}
						sqlText = string.Join(" UNION ALL ", arr_sqlText);
						//Check if we are not deleting the item which is used
						rs = conn.ExecuteSelectCommand(sqlText, cmdPars);
						while(!rs.Eof)
						{
							string itemTocheckId = Conversions.ToString(rs["id"]);
							string itemTocheckType = Conversions.ToString(rs["reltypename"]);
							string instanceDataTableName = Conversions.ToString(rs["reltablename"]);
							// The update uses its own parameter collection, so the shared one
							// keeps @id for the union queries of later data-source ids.
							var updatePars = new InnovatorDBCommandParameterCollection();
							updatePars.Add("@id",	InnovatorDataType.item_, itemTocheckId);
							// A relationship that is itself being deleted has its RELATED_ID set
							// to NULL, so this item can go first. A surviving relationship that
							// points here aborts the deletion with its type and keyed_name.
							if(_itemsToDeleteIDs.ContainsKey(itemTocheckId))
							{
								sqlText = " UPDATE " + InnDatabase.GetTableName(instanceDataTableName) + " SET [RELATED_ID] = NULL " + 
									" WHERE [ID] = @id";
								conn.ExecuteSQL(sqlText, updatePars);
							}
							else
							{
								string refItemsFoundErrorMessage = CCO.ErrorLookup.Lookup("PurgeItemEx2_ReferencedItemFound", itemTocheckType, (string)rs["keyed_name"]);
								XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault,
									refItemsFoundErrorMessage,
										"ItemMethods: PurgeItemEx2: Referenced items found (type=" + itemTocheckType + ":" + (string)rs["keyed_name"] + ")");
								throw new InnovatorServerException(outDom);
							}
							rs.MoveNext();
						}
					}
				}
			}
			else
			{
				// History for an ItemType is removed in the Validate pass, before any row is
				// deleted.
				if(mode == PurgeItemMode.Validate && string.Equals(itemTypeName, "ItemType", StringComparison.Ordinal))
				{
					DeleteHistory(id);
				}
			}


			// counter first receives the number of relationship rows that point to the dependent
			// related item. It is then reused as a flag: 1 means every referencing relationship is
			// in this deletion, 2 means some of them survive.
			RelationshipTypeInfo relTypeInfo = null;
			string generationIdToCheck = "";
			string relIdToCheck = "";
			bool isFatalV = false; //~ isFatalVersioned
			int counter = 0;

			if(isRelationship)
			{
				//retrieve related info
				relTypeInfo = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.ByItemTypeId, itemTypeId, false);

				//update the parent's modified_on before deletion if needed
				if(relTypeInfo.UpdateParentOnDelete)
				{
					// Runs in both passes. Without a parentId, the parent is found through this
					// row's SOURCE_ID, so the update has to happen while the row still exists.
					UpdateParent(CCO.DB.InnDatabase, id, itemType.Instance_data, relTypeInfo.Parent_instance_data, parentId, conn);
				}

				string relatedIdOfRel = "";
				bool isRelatedIsDependent = false;
				if(relTypeInfo != null)
				{
					// isFatalV is true when the relationship type has no Source_id. In that case
					// the descent into this item's own relationships is skipped below.
					isFatalV = string.IsNullOrEmpty(relTypeInfo.Source_id);
					relatedIdOfRel = relTypeInfo.Related_id;
					isRelatedIsDependent = relTypeInfo.Related_is_dependent;
				}
				// Only a related item marked as dependent is a candidate for deletion together
				// with the relationship.
				if(!string.IsNullOrEmpty(relatedIdOfRel) && isRelatedIsDependent)
				{
					generationIdToCheck = "";
					relIdToCheck = relatedIdOfRel;

					// When descending from a parent, the caller already passed the related_id.
					// Otherwise it is read from this relationship's row.
					if(!string.IsNullOrEmpty(relatedId))
					{
						generationIdToCheck = relatedId;
					}
					else
					{
						cmdPars.Clear();
						cmdPars.Add("@id", InnovatorDataType.item_, id);
						sqlText = "\r\nSELECT [RELATED_ID] " + 
						"\r\nFROM   " + instanceData +
						"\r\nWHERE  [ID] = @id ";
						var dataSet = conn.ExecuteSelectCommand(sqlText, cmdPars);
						if(!dataSet.Eof)
						{
							generationIdToCheck = Conversions.ToString(dataSet["related_id", ""]);
						}
					}

					if(!string.IsNullOrEmpty(generationIdToCheck))
					{
						cmdPars.Clear();
						cmdPars.Add("@id", InnovatorDataType.item_, generationIdToCheck);
						// Sums, across every relationship type that uses the related item's type,
						// the rows whose RELATED_ID is the dependent item. Example: two
						// relationship types with 2 and 1 such rows give counter = 3.
						usedasRelTypes = CCO.Cache.GetUsedasRelTypesListFromCache(relIdToCheck);
						if(usedasRelTypes != null)
						{
							string[] arr_sqlText = new string[usedasRelTypes.Count];
							for(int i = 0; i <= usedasRelTypes.Count - 1; i++)
							{
								usedasRelTypeInfo = usedasRelTypes[i];
								sqlText = "\r\nSELECT COUNT(*) AS [COUNTER] " +
								"\r\nFROM   " + InnDatabase.GetTableName(usedasRelTypeInfo.Instance_data) +
								"\r\nWHERE  [RELATED_ID] = @id ";
								arr_sqlText[i] = sqlText;
							}
							sqlText = "SELECT SUM([COUNTER]) FROM (" + string.Join(" UNION ALL ", arr_sqlText) + ") AS [A]";
							rs = conn.ExecuteSelectCommand(sqlText, cmdPars);
							counter = Conversions.ToInteger(rs[0]);
							int counter2 = 0;
							List<string> tmp;

							// If the list of relationships recorded for the related item has as
							// many entries as the count, every reference comes from this deletion.
							// The loop then checks each listed id against the set; if all are
							// present, every referencing RELATED_ID is set to NULL so the related
							// item can be deleted.
							if(mode == PurgeItemMode.Delete)
							{
								//1 - no delete is found set related to NULL;
								//2 - some relationships are not deleted
								if(_itemsToDeleteIDs.TryGetValue(generationIdToCheck, out tmp) && tmp.Count == counter)
								{
									counter = 1;
									for(counter2 = 0; counter2 <= tmp.Count - 1; counter2++)
									{
										if(!_itemsToDeleteIDs.ContainsKey(tmp[counter2]))
										{
											counter = 2;
										}
									}
									if(counter == 1)
									{
										cmdPars.Clear();
										for(int i = 0; i <= usedasRelTypes.Count - 1; i++)
										{
											usedasRelTypeInfo = usedasRelTypes[i];
											sqlText = " UPDATE " 
												+ InnDatabase.GetTableName(usedasRelTypeInfo.Instance_data) 
												+ " SET [RELATED_ID] = NULL " + " WHERE [RELATED_ID] = @related_id";
											cmdPars.Clear();
											cmdPars.Add("@related_id", InnovatorDataType.item_, generationIdToCheck);
											conn.ExecuteSQL(sqlText, cmdPars);
										}
									}
								}
							}
							else
							{
								// Registers this relationship under the related item's id. A first
								// registration, or a list that now matches the count without this
								// id having been seen before, leads to checking every listed id
								// against the set; otherwise counter becomes 2. Example: with a
								// count of 2, the first visit creates [r1] and counter becomes 1,
								// and the second makes [r1, r2], which matches the count, so
								// counter becomes 1 again.
								bool isRelatedIdAlreadyExists = false;
								bool isNewRelatedId = false;
								if(!_itemsToDeleteIDs.TryGetValue(generationIdToCheck, out tmp))
								{
									tmp = new List<string>();
									tmp.Add(id);
									_itemsToDeleteIDs.Add(generationIdToCheck, tmp);
									isNewRelatedId = true;
								}
								else
								{
									if(!tmp.Contains(id))
									{
										tmp.Add(id);										
									}
									else
									{
										isRelatedIdAlreadyExists = true;										
									}
								}

								//1 - no relationship anymore; 2 - not all of them
								if(((tmp.Count == counter) && !isRelatedIdAlreadyExists) || isNewRelatedId)
								{
									counter = 1;
									for(counter2 = 0; counter2 <= tmp.Count - 1; counter2++)
									{
										if(!_itemsToDeleteIDs.ContainsKey(tmp[counter2]))
										{
											counter = 2;
										}
									}
								}
								else
								{
									counter = 2;
								}
							}
							// The SUM query returns one row. When other relationships still
							// reference the item (counter above 1), both ids are cleared, so the
							// related item is not processed further.
							if(!rs.Eof && counter > 1)
							{
								relIdToCheck = null;
								generationIdToCheck = null;
							}
						}
					}
				}
			}

			// Scans item properties that are not system properties, plus system File references
			// other than related_id. When the property's data-source type is dependent, the item
			// it references is deleted with this one if nothing else points to it.
			string fileTypeId = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, CCO.ItemTypes.File.Name).Id;
			var itemProperties = itemType.GetProperties(CCO.Cache);
			for(int i = 0; i <= itemProperties.Count - 1; i++)
			{
				var prop = itemProperties[i];
				var propName = prop.Name;

				if(prop.Data_type == InnovatorDataType.item_)
				{
					if(!prop.Is_System || (string.Equals(prop.Data_source, fileTypeId, StringComparison.Ordinal) && !string.Equals(propName, "related_id", StringComparison.Ordinal)))
					{
						var propertySource = prop.GetDataSourceItemType(CCO.Cache);
						var itemType2Id = propertySource.Id;
						var itemType2Name = propertySource.Name;

						if(propertySource.Is_dependent)
						{
							cmdPars.Clear();
							cmdPars.Add("@id", InnovatorDataType.item_, id);
							sqlText = "\r\nSELECT "+ propName +
								"\r\nFROM   " + instanceData +
								"\r\nWHERE  [ID] = @id ";
							rs = conn.ExecuteSelectCommand(sqlText, cmdPars);
							if(!rs.Eof)
							{
								string propId = Conversions.ToString(rs[propName, ""]);
								// Finds every property whose data source is the referenced item's
								// type, excluding properties named id. These are used to count
								// other rows that still point at the same referenced item.
								sqlText = "\r\nSELECT pr.[NAME], " +
											"\r\n       it.[INSTANCE_DATA] " +
											"\r\nFROM   " + InnDatabase.GetTableName("PROPERTY") + " AS pr " +
											"\r\n       INNER JOIN " + InnDatabase.GetTableName("ITEMTYPE") + " it " +
											"\r\n         ON pr.[SOURCE_ID] = it.[ID] " +
											"\r\nWHERE  pr.[DATA_SOURCE] = @id " +
												"\r\n       AND pr.[NAME] <> @name ";
								//NOTE: Excluding 'id' field for possible references in same table!
								cmdPars.Clear();
								cmdPars.Add("@id", InnovatorDataType.item_,	itemType2Id);
								cmdPars.Add("@name", InnovatorDataType.string_, "id");
								rs = conn.ExecuteSelectCommand(sqlText, cmdPars);

								sqlText = "";
								cmdPars.Clear();
								cmdPars.Add("@id", InnovatorDataType.item_, id);
								while(!rs.Eof)
								{
									var propName2 = Conversions.ToString(rs["name"]);

									// System property names are left out of the count.
									if(!Constants.SystemProperties.IsMatch(propName2))
									{
										// Each branch counts rows other than this item whose
										// propName2 equals the referenced id. The trailing " UNION
										// ALL " is 11 characters, which Strings.Left removes
										// below.
										sqlText = sqlText + " SELECT COUNT(*) AS [COUNTER]"
										+ "  FROM "
										+ InnDatabase.GetTableName(Conversions.ToString(rs["instance_data"]))
										+ " WHERE " + propName2 + "=@" + propName2 + "  AND [ID] <> @id UNION ALL ";
										cmdPars.Add("@" + propName2, InnovatorDataType.item_, propId);
									}
									rs.MoveNext();
								}
								if(sqlText != "")
								{
									sqlText =
										Strings.Left(sqlText, Strings.Len(sqlText) - 11);
									sqlText = " SELECT SUM([COUNTER]) AS [CNT]  FROM (" + sqlText + ") AS [A]";
								}
								rs = conn.ExecuteSelectCommand(sqlText, cmdPars);

								// No other referencing row, or no result at all, means the
								// dependent item is left orphaned. inDom and outDom are reloaded
								// in place before the recursion, so the caller's documents now
								// describe the dependent item.
								if(rs.Eof || Conversions.ToInteger(rs["cnt"]) == 0)
								{
									inDom.LoadXml("<Item type='" + itemType2Name + "' id='" + propId + "' />");
									outDom.LoadXml("<Empty />");
									// In Delete mode, the recursion happens only if the dependent
									// id was recorded during Validate with an empty relationship
									// list.
									if(mode == PurgeItemMode.Validate || (_itemsToDeleteIDs.TryGetValue(propId, out var x) && x.Count == 0))
									{
										PurgeItem_Implementation(CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, itemType2Name), propId, inDom, outDom, id, "", mode, isActionDelete);
									}
								}
							}
						}
					}
				}
			}

			string relId2Delete = "";
			// Type-specific cleanup runs in both passes. It may set relId2Delete, which the Delete
			// block below overwrites for relationships when the row is found.
			itemType.PurgeSpecificDependencies(mode, this, parentId, _itemsToDeleteIDs, id, ref relId2Delete);

			cmdPars.Clear();
			// Descends into every relationship whose SOURCE_ID is this item, using one UNION ALL
			// query across the type's relationship types. @nameN places the relationship type name
			// in column 0.
			if(!isFatalV)
			{
				//Descend to dependent relationship and delete them
				var itRelTypesList = CCO.Cache.GetRelTypesListFromCache(itemTypeId, true);
				if(itRelTypesList != null && itRelTypesList.Count > 0)
				{
					var arrSQLTexts = new string[itRelTypesList.Count];
					for(int i = 0; i <= itRelTypesList.Count - 1; i++)
					{
						usedasRelTypeInfo = itRelTypesList[i];
						sqlText = "\r\nSELECT @name" + Conversions.ToString(i) + ", " +
						"\r\n       [ID], " +
						"\r\n       [RELATED_ID] " +
						"\r\nFROM   " + InnDatabase.GetTableName(usedasRelTypeInfo.Instance_data) +
						"\r\nWHERE  [SOURCE_ID] = @id " +
						"\r\n";
						arrSQLTexts[i] = sqlText;
						cmdPars.Add("@name" + Conversions.ToString(i), InnovatorDataType.string_, usedasRelTypeInfo.Name);
					}
					cmdPars.Add("@id", InnovatorDataType.item_, id);
					rs = conn.ExecuteSelectCommand(string.Join("UNION ALL \r\n", arrSQLTexts), cmdPars);
					// One request document is reused for all rows: its type, id and related_id are
					// overwritten before each recursive call. The call passes this item as
					// parentId and the old related_id, so the child does not have to read it
					// again.
					XmlDocument messageToRelationship = XML.CreateNewXMLDocument();
					messageToRelationship.LoadXml(string.Format(CultureInfo.InvariantCulture
						, "<Item action='delete'><source_id>{0}</source_id></Item>", id));
					while(!rs.Eof)
					{
						string oldRelatedIdValue = Conversions.ToString(rs["related_id", null]);
						messageToRelationship.DocumentElement.SetAttribute("type", Conversions.ToString(rs[0]));
						messageToRelationship.DocumentElement.SetAttribute("id", Conversions.ToString(rs["id"]));
						XML.SetItemProperty(messageToRelationship.DocumentElement, "related_id", oldRelatedIdValue);
						var itemDependency = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, Conversions.ToString(rs[0]));

						PurgeItem_Implementation(itemDependency, Conversions.ToString(rs["id"]), messageToRelationship, outDom, id, oldRelatedIdValue, mode, isActionDelete);
						rs.MoveNext();
					}
				}
			}

			// Read before the Delete block removes the RelationshipType row and its cache entry.
			string oldSourceID = "";
			if(isNameCollectionsItemType)
			{
				RelationshipTypeInfo relItemType = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.ById, id);		
				oldSourceID = relItemType.Relationship_id;
			}

			if(mode == PurgeItemMode.Delete)
			{
				CCO.History.BeforeAction(HistorableActions.Delete, itemType, id);

				string sqlToExecute = string.Empty;
				string configId = null;
				var updateVersion = new InnovatorDBCommandParameterCollection();
				
				// Reads generation data before the DELETE. For versionable items, unless the
				// action is delete, it prepares promotion of the previous generation to current.
				// For relationships it keeps the SOURCE_ID for the transaction check.
				if((isVersionable && !isActionDelete) || isRelationship)
				{
					//Select previous parameters of a current item to be deleted.
					sqlText = "\r\nSELECT " + InnDatabase.sqlNull() + "([GENERATION], 1)   AS [GENERATION], " +
						"\r\n       " + InnDatabase.sqlNull() + "([IS_CURRENT], '0') AS [IS_CURRENT], " +
						"\r\n       [CONFIG_ID], " +
										"\r\n       [PERMISSION_ID]";
					if(isRelationship)
					{
						sqlText += ", " +
											"\r\n       [SOURCE_ID] " +
											"\r\n";
					}
					sqlText += "FROM   " + instanceData + "\r\nWHERE  [ID] = @id ";

					cmdPars.Clear();
					cmdPars.Add("@id", InnovatorDataType.item_, id);
					rs = conn.ExecuteSelectCommand(sqlText, cmdPars);

					if(!rs.Eof)	
					{

						// sqlText is reused to hold the deleted generation, which is later bound
						// as @deleted_generation.
						sqlText = Conversions.ToString(rs["generation"]);
						configId = Conversions.ToString(rs["config_id"]);
						if(isRelationship)
						{
							relId2Delete = Conversions.ToString(rs["source_id", ""]);
					}
						// Applies only when the deleted row was current. The update makes current
						// the row with the highest generation below the deleted one in the same
						// config, where a null generation counts as 1. Example: with generations
						// 1, 2 and 3, deleting 3 makes 2 current.
						if(isVersionable && Conversions.ToBoolean(rs["is_current", false]))
						{
							// Setting is_current to 1 for the next version of the item to be promoted.
							
							sqlToExecute =
								"\r\nUPDATE " + instanceData +
								"\r\nSET    [IS_CURRENT] = @is_current, [ARAS:UNIQUENESS_HELPER] = NULL " +
								"\r\nWHERE  [CONFIG_ID] = @config_id " +
								"\r\n       AND " + InnDatabase.sqlNull() + "([GENERATION], 1) = (SELECT MAX(" + InnDatabase.sqlNull() + "([GENERATION], 1)) " + 
								"\r\n                                      FROM   " + instanceData  +
								"\r\n                                      WHERE  [CONFIG_ID] = @config_id " +
								"\r\n                                             AND " + InnDatabase.sqlNull() + "([GENERATION], 1) < @deleted_generation) ";
							updateVersion.Add("@config_id", InnovatorDataType.item_, configId);
							updateVersion.Add("@deleted_generation", InnovatorDataType.integer_, sqlText);
							updateVersion.Add("@is_current", InnovatorDataType.boolean_, "1");
						}
					}
				}
				// Deleting an ItemType also drops its instance table, found through instance_data,
				// before the ItemType row itself is deleted.
				if(string.Equals(itemTypeName, CCO.ItemTypes.ItemType.Name, StringComparison.Ordinal))
				{
					sqlText = "SELECT instance_data FROM " + conn.GetTableName("ITEMTYPE") + "WHERE  [ID] = @id ";
					cmdPars.Clear();
					cmdPars.Add("@id", InnovatorDataType.item_, id);
					rs = conn.ExecuteSelectCommand(sqlText, cmdPars);
					var tableSufix = Conversions.ToString(rs["instance_data", null]);
					if (!string.IsNullOrEmpty(tableSufix))
					{
						conn.DropTable(tableSufix);	
					}
				}

				sqlText = "\r\nDELETE FROM " + instanceData +
				"\r\nWHERE  [ID] = @id ";
				cmdPars.Clear();
				cmdPars.Add("@id", InnovatorDataType.item_, id);
				conn.ExecuteSQL(sqlText, cmdPars);

				// The promotion runs after the DELETE. If a row was promoted, references that
				// float to the latest version are re-pointed to the new current generation.
				if(!string.IsNullOrEmpty(sqlToExecute))
				{
					int actualInt = conn.ExecuteSQL(sqlToExecute, updateVersion);
					if(actualInt > 0)
					{
						var cmdPars2 = new InnovatorDBCommandParameterCollection();
						cmdPars2.Add("@config_id", InnovatorDataType.item_, configId);
						cmdPars2.Add("@is_current", InnovatorDataType.boolean_, "1");
						UpdateReferencesToVersionableItems(itemType, "config_id=@config_id AND is_current=@is_current", cmdPars2);
					}
				}

				CCO.Cache.ClearCachedItemInternal(itemTypeName, id);

				// relId2Delete may now hold the relationship's source id. The transaction decides
				// whether that source needs a later check.
				if(isRelationship)
				{
					relTypeInfo = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.ByItemTypeId, itemTypeId);
					CCO.Transaction.TransactionAddRelToCheckIfNeed(relTypeInfo, ref relId2Delete);
				}

				AllDeletedIds[id] = null;

				CCO.History.AfterAction(HistorableActions.Delete, itemType, id, null);
			}

			if(isNameCollectionsItemType)
			{
				// preserveItemType='1' on the request keeps the ItemType generated for a
				// RelationshipType. Otherwise that ItemType is purged in the same mode through a
				// new request that carries a marker attribute.
				bool doNotDelete = string.Equals(inDom.DocumentElement.GetAttribute("preserveItemType"), 
					"1", StringComparison.Ordinal);
				if(!doNotDelete)
				{
					var inDom2 = CreateXMLDocument();
					inDom2.LoadXml("<Item type='ItemType' id='" + oldSourceID + "' " +
					               "this-is-very-special-attribute-to-prevent-getitem-during-onbeforedelete-event-handling='1' />");
					outDom.LoadXml("<Empty />");
					ItemTypeInfo itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, CCO.ItemTypes.ItemType.Name);
					PurgeItem_Implementation(itemTypeInfo, oldSourceID, inDom2, outDom, "", "", mode, isActionDelete);
				}
			}

			if(!string.IsNullOrEmpty(relIdToCheck))
			{
				// A dependent related item is always visited in Validate mode. In Delete mode it
				// is visited only when counter is 0 or 1, meaning no surviving relationship
				// references it.
				if((mode == PurgeItemMode.Delete && counter <= 1) || mode == PurgeItemMode.Validate)
				{
					var itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relIdToCheck);
					XmlDocument incomingDom = CreateXMLDocument();
					incomingDom.LoadXml(string.Format(CultureInfo.InvariantCulture,
						"<Item id='{0}' type='{1}' typeId='{2}' />", generationIdToCheck, itemTypeInfo.Name, itemTypeInfo.Id));
					PurgeItem_Implementation(itemTypeInfo, generationIdToCheck, incomingDom, outDom, id, "", mode, isActionDelete);
				}
			}

			if(string.Equals(itemTypeName, CCO.ItemTypes.ItemType.Name, StringComparison.Ordinal))
			{
				// Forms collected earlier are purged after their ItemType. listFormIDs was set
				// under this same condition, so it is not null here.
				ItemTypeInfo itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, CCO.ItemTypes.Form.Name);
				foreach(var formId in listFormIDs)
				{
					XmlDocument incomingDom = XML.CreateNewXMLDocument();
					incomingDom.LoadXml(string.Format(CultureInfo.InvariantCulture,
						"<Item id='{0}' type='{1}' typeId='{2}' />", formId, itemTypeInfo.Name, itemTypeInfo.Id));
					PurgeItem_Implementation(itemTypeInfo, formId, incomingDom, outDom, "", "", mode, isActionDelete);
				}
			}
			
			if(mode == PurgeItemMode.Delete)
			{
				// onAfterDelete fires for this item only after all of its dependents have been
				// handled.
				var args = new Dictionary<XmlDocument, object>();
				args.Add(inDom, new OnAfterDeleteEventArgs(id, new[] { id }));
				CCO.ServerEvents.Execute(itemType, "onAfterDelete", EventSpecificData.OnAfterDelete, args, true);
			}
			MakeResponseMessage(outDom, "Ok");
		}

		#region delete item private help methods
		/// <summary>
		/// Registers the file under each vault path returned by GetAllFileVaults. Dictionary.Add
		/// throws if the same file id is registered twice for one vault.
		/// </summary>
		private void AddFileToDelete(string fileId)
		{
			ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, CCO.ItemTypes.File.Name);
			string filename = CCO.ExportImport.GetFileName(itemType, fileId);

			// get all vaults(hot/cold) path in which the file is installed.
			List<String> pathList = CCO.ExportImport.GetAllFileVaults(fileId, false);

			foreach(string path in pathList)
			{
				Dictionary<string, string> dict;
				if(!_files2DeleteDict.ContainsKey(path))
				{
					dict = new Dictionary<string, string>();
					_files2DeleteDict.Add(path, dict);
				}
				else
				{
					dict = _files2DeleteDict[path];
				}
				dict.Add(fileId, filename);
			}
		}

		/// <summary>
		/// Removes History rows first and then their History_Container rows, both keyed by the
		/// ItemType id, in one batch.
		/// </summary>
		private void DeleteHistory(string itemTypeId)
		{
			string historyTableName = InnDatabase.GetTableName("History");
			string historyContainerTableName = InnDatabase.GetTableName("History_Container");
			string sqlText =
				"\r\nDELETE FROM " + historyTableName + 
				"\r\nWHERE  [SOURCE_ID] IN (SELECT [ID] " +
				"\r\n                       FROM   " + historyContainerTableName +
				"\r\n                       WHERE  [ITEMTYPE_ID] = @id);" +
				"\r\nDELETE FROM " + historyContainerTableName +
				"\r\nWHERE  [ITEMTYPE_ID] = @id ";

			var cmdPars = new InnovatorDBCommandParameterCollection();
			cmdPars.Add("@id", InnovatorDataType.item_, itemTypeId);
			InnDatabase.ExecuteSQL(sqlText, cmdPars);
		}

		/// <summary>
		/// First step of physical file removal. For each vault it sends one PrepareDeleteFile batch
		/// and stores the matching RestoreFile and ConfirmDeleteFile batches. A fault throws after
		/// the restore entry is stored, while confirm entries exist only for vaults that succeeded.
		/// A second call on the same instance would add the same vault keys again, which
		/// Dictionary.Add rejects.
		/// </summary>
		internal void DeletePhysicalFiles(ref XmlDocument outDom)
		{
			outDom.LoadXml("<empty />");
			if(_files2DeleteDict.Count == 0)
			{
				return;
			}

			foreach(KeyValuePair<string, Dictionary<string, string>> keyValuePair in _files2DeleteDict)
			{
				// Initial builder capacity only, at about 100 characters per file.
				int lenEstimated = keyValuePair.Value.Count*100;
				string vaultId = keyValuePair.Key;
				var sbRequestXmlPrepare = new StringBuilder(lenEstimated);
				var sbRequestXmlRestore = new StringBuilder(lenEstimated);
				var sbRequestXmlConfirm = new StringBuilder(lenEstimated);

				foreach(KeyValuePair<string, string> fileInfo in keyValuePair.Value)
				{
					string fileId = fileInfo.Key;
					// construct and send out request xml
					sbRequestXmlPrepare.Append("<Item type='File' action='PrepareDeleteFile' id='" + fileId + "' />");
					sbRequestXmlRestore.Append("<Item type='File' action='RestoreFile' id='" + fileId + "' />");
					sbRequestXmlConfirm.Append("<Item type='File' action='ConfirmDeleteFile' id='" + fileId + "' />");
				}
				if(sbRequestXmlPrepare.Length > 0)
				{
					string requestXml = CCO.XML.WrapInEnvelope("<PrepareDeleteFile>" + sbRequestXmlPrepare.ToString() + "</PrepareDeleteFile>");
					string requestXmlRestore = CCO.XML.WrapInEnvelope("<RestoreFile>" + sbRequestXmlRestore.ToString() + "</RestoreFile>");
					string requestXmlConfirm = CCO.XML.WrapInEnvelope("<ConfirmDeleteFile>" + sbRequestXmlConfirm.ToString() + "</ConfirmDeleteFile>");
					_preDeleteFilesDict.Add(vaultId, requestXmlRestore);

					CCO.Utilities.SendRequestToVaultServer(vaultId, requestXml, "PrepareDeleteFile", outDom);
					if(XML.HasAnyFault(outDom))
					{
						throw new InnovatorServerException(outDom);
					}

					_confirmDeleteFilesDict.Add(vaultId, requestXmlConfirm);

					if(XML.HasAnyFault(outDom))
					{
						throw new InnovatorServerException(outDom);
					}
				}
			}
		}

		/// <summary>
		/// Sends each stored confirm batch. The first fault stops the loop and is left in outDom
		/// for the caller rather than thrown.
		/// </summary>
		internal void ConfirmDeleteFiles(ref XmlDocument outDom)
		{
			outDom.LoadXml("<empty />");
			foreach(KeyValuePair<string, string> keyValuePair in _confirmDeleteFilesDict)
			{
				string vaultId = keyValuePair.Key;
				CCO.Utilities.SendRequestToVaultServer(vaultId, keyValuePair.Value, "ConfirmDeleteFile", outDom);
				if(XML.HasAnyFault(outDom))
				{
					break;
				}
			}
		}

		/// <summary>
		/// Sends a RestoreFile batch to every vault whose preparation was attempted. The first
		/// fault throws.
		/// </summary>
		internal void RestoreDeletedFiles(ref XmlDocument outDom)
		{
			outDom.LoadXml("<empty />");
			foreach(KeyValuePair<string, string> keyValuePair in _preDeleteFilesDict)
			{
				string vaultId = keyValuePair.Key;
				CCO.Utilities.SendRequestToVaultServer(vaultId, keyValuePair.Value, "RestoreFile", outDom);
				if(XML.HasAnyFault(outDom))
				{
					throw new InnovatorServerException(outDom);
				}
			}
		}

		/// <summary>
		/// Sets MODIFIED_ON on the parent row to the database's current time. With parentId known,
		/// that row is updated directly. Otherwise the parent is found through the relationship
		/// row's SOURCE_ID, so this must run while that row still exists.
		/// </summary>
		private static void UpdateParent(IInnovatorDatabase innovatorDatabase, string id, string instanceData, string parentData, string parentId, IInnovatorDatabase conn)
		{
			string sqlText = null;
			InnovatorDBCommandParameterCollection cmdPars = new InnovatorDBCommandParameterCollection();
			if(!string.IsNullOrEmpty(parentId))
			{
				cmdPars.Add("@id", InnovatorDataType.item_, parentId);
				sqlText = "UPDATE " 
					+ innovatorDatabase.GetTableName(parentData) 
					+ "\r\nSET    [MODIFIED_ON] = "
					+ innovatorDatabase.sqlNow()
					+ "\r\nWHERE  [ID] = @id";
			}
            else
			{
				cmdPars.Add("@id", InnovatorDataType.item_, id);
				sqlText = "UPDATE "
					+ innovatorDatabase.GetTableName(parentData)
					+ "\r\nSET    [MODIFIED_ON] = "
					+ innovatorDatabase.sqlNow()
					+ "\r\nWHERE  [ID] = (SELECT [SOURCE_ID] " +
					"\r\n               FROM   " + innovatorDatabase.GetTableName(instanceData) +
					"\r\n               WHERE  [ID] = @id) ";
			}
			conn.ExecuteSQL(sqlText, cmdPars);
		}

		/// <summary>
		/// After an earlier generation becomes current, re-points references to versionable items
		/// on the rows matched by whereClause. Candidate properties are item properties pointing to
		/// versionable types that float to the latest version, plus related_id on relationships,
		/// excluding id, config_id and a relationship's source_id. Each row's relationships are
		/// then processed recursively with source_id set to that row and is_current = 1.
		/// </summary>
		private void UpdateReferencesToVersionableItems(ItemTypeInfo itemType, string whereClause, InnovatorDBCommandParameterCollection pars)
		{
			PropertiesList itemProperties = itemType.GetProperties(CCO.Cache);
			List<PropertyInfo> propertyInfos = new List<PropertyInfo>();
			
			//Find out which properties we need to update
			for (int i = 0; i <= itemProperties.Count - 1; i++)
			{
				PropertyInfo propertyInfo = itemProperties[i];
				if (propertyInfo.Data_type == InnovatorDataType.item_)
				{
					string propName = propertyInfo.Name;
					if (string.Equals(propName, "id", StringComparison.Ordinal)) continue;
					if (string.Equals(propName, "config_id", StringComparison.Ordinal)) continue;
					if (string.Equals(propName, "source_id", StringComparison.Ordinal) && itemType.Is_relationship) continue;

					ItemTypeInfo propType = propertyInfo.GetDataSourceItemType(CCO.Cache);
					// When there is no data-source type or the type is not versionable, there is
					// nothing to float.
					if (propType == null || !propType.Is_versionable) continue;

					if (propertyInfo.DoFloatToTheLatestVersion	||
						(string.Equals(propName, "related_id", StringComparison.Ordinal) && itemType.Is_relationship))
					{
						propertyInfos.Add(propertyInfo);
					}
				}
			}
			if (propertyInfos.Count == 0) return;

			//Retrieve values
			StringBuilder sqlQuery = new StringBuilder();
			sqlQuery.Append("SELECT id");
			for (int i = 0; i <= propertyInfos.Count - 1; i++)
			{
				PropertyInfo propertyInfo = propertyInfos[i];
				var propName = propertyInfo.Name;
				sqlQuery.Append(", ");
				sqlQuery.Append(propName);
				// behavior is read alongside related_id so the float decision below can use it.
				if (string.Equals(propName, "related_id", StringComparison.Ordinal) && itemType.Is_relationship)
				{
					sqlQuery.Append(", behavior");
				}

			}
			sqlQuery.AppendLine();
			sqlQuery.Append("FROM ");
			sqlQuery.AppendLine(itemType.TableName(CCO.DB.InnDatabase));
			sqlQuery.Append("WHERE ");
			sqlQuery.Append(whereClause);

			var rs = CCO.DB.InnDatabase.ExecuteSelectCommand(sqlQuery.ToString(), pars);
			while (!rs.Eof)
			{
				var rowId = Conversions.ToString(rs["id"]);
				// Rows that are part of the current deletion are skipped.
				if (_itemsToDeleteIDs.ContainsKey(rowId))
				{
					rs.MoveNext(); //No need to update, because all riks of having these references = nil
					continue;
				}

				Dictionary<ItemTypeInfo, InfoRequiredToPerformFloat> infoPerItemType = new Dictionary<ItemTypeInfo, InfoRequiredToPerformFloat>();
				for (int i = 0; i <= propertyInfos.Count - 1; i++)
				{
					PropertyInfo propertyInfo = propertyInfos[i];
					var propName = propertyInfo.Name;
					var propType = propertyInfo.GetDataSourceItemType(CCO.Cache);
					bool needProcess = true;

					if (string.Equals(propName, "related_id", StringComparison.Ordinal) && itemType.Is_relationship)
					{
						//Set of values to consider is more restrictive for relationships then for other items.
						var behavior = Conversions.ToString(rs["behavior", null]);
						// On relationships, related_id floats only when behavior is float or
						// hard_float.
						if (string.Equals(behavior, "float", StringComparison.Ordinal) ||
							string.Equals(behavior, "hard_float", StringComparison.Ordinal))
						{
							needProcess = true;
						}
						else
						{
							needProcess = false;
						}
					}

					var itemProp = Conversions.ToString(rs[propName, null]);
					if (itemProp != null)
					{
						string itemProp2 = null;
						bool needUpdate = false;
						if (needProcess)
						{
							// GetIsCurrentItemId gives the current generation's id for the stored
							// id. A different value means the reference is stale, and both ids are
							// added to AllGenerationIds as a pair.
							itemProp2 = CCO.AddItem.GetIsCurrentItemId(propType, itemProp);
							if (!string.Equals(itemProp, itemProp2, StringComparison.Ordinal))
							{
								needUpdate = true;
							}
						}

						if (needUpdate)
						{
							InfoRequiredToPerformFloat info;
							if (!infoPerItemType.TryGetValue(propType, out info))
							{
								info = new InfoRequiredToPerformFloat();
								infoPerItemType.Add(propType, info);
							}
							var dictValue = infoPerItemType[propType];
							dictValue.PropsToFloat.Add(propertyInfo.Name);
							dictValue.AllGenerationIds.Add(itemProp);
							dictValue.AllGenerationIds.Add(itemProp2);
						}
					}
				}

				foreach (ItemTypeInfo info2FloatTo in infoPerItemType.Keys)
				{
					InfoRequiredToPerformFloat info2FloatTo2 = infoPerItemType[info2FloatTo];
					var props = info2FloatTo2.PropsToFloat;
					var allGenerationIds = info2FloatTo2.AllGenerationIds;
					// Makes one FloatItems call per target item type for this row.
					CCO.VersionItem.FloatItems(info2FloatTo, itemType, props, allGenerationIds, new[] { rowId});
				}

				//Deal with relationships
				var itRelTypesList = CCO.Cache.GetRelTypesListFromCache(itemType.Id, false);
				for (int i = 0; i <= itRelTypesList.Count - 1; i++)
				{
					RelationshipTypeInfo relTypeInfo = itRelTypesList[i];
					ItemTypeInfo relTypeItemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, relTypeInfo.Relationship_id);
					var itCmdPars = new InnovatorDBCommandParameterCollection();
					itCmdPars.Add("@source_id", InnovatorDataType.item_, rowId);
					itCmdPars.Add("@is_current", InnovatorDataType.boolean_, "1");
					UpdateReferencesToVersionableItems(relTypeItemTypeInfo, "source_id=@source_id AND is_current=@is_current", itCmdPars);
				}
				rs.MoveNext();
			}
		}

		/// <summary>
		/// Validate records ids and checks permissions without deleting anything. Delete detaches
		/// references and removes rows.
		/// </summary>
		internal enum PurgeItemMode : byte
		{
			Validate,
			Delete
		}

		/// <summary>
		/// Forwards to the single-argument overload, which reports faults as exceptions.
		/// </summary>
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
		[SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "responseDom")]
		public void DeleteItem(ref XmlDocument passedItemDom, ref XmlDocument responseDom)
		{
			DeleteItem(passedItemDom);
		}

		/// <summary>
		/// For a versionable type, each existing id is expanded to every generation sharing its
		/// CONFIG_ID, and those generations are purged together. The ids of a non-versionable type
		/// are purged in one request. Faults written to outDom are raised as exceptions.
		/// </summary>
		internal void DeleteItem(string itemTypeName, string[] ids)
		{
			ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, itemTypeName);
			string instanceDataTableName = InnDatabase.GetTableName(itemType.Instance_data);

			if (itemType.Is_versionable)
			{
				// Ids that are not found in the table are skipped, because only rows returned by
				// this query are expanded.
				var itemCriteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", ids);
				var cmdPars = new InnovatorDBCommandParameterCollection(itemCriteria);

				var sqlText = "\r\nSELECT [ID] " +
							"\r\nFROM   " + instanceDataTableName +
							"\r\nWHERE  " + itemCriteria.SqlClause;
				var rs = InnDatabase.ExecuteSelectCommand(sqlText, cmdPars);

				while (!rs.Eof)
				{
					cmdPars.Clear();
					cmdPars.Add("@id", InnovatorDataType.item_, Conversions.ToString(rs["id"]));
					sqlText = "\r\nSELECT [ID] " +
								"\r\nFROM   " + instanceDataTableName +
								"\r\nWHERE  [CONFIG_ID] = (SELECT [CONFIG_ID] " +
								"\r\n                      FROM   " + instanceDataTableName +
								"\r\n                      WHERE  [ID] = @id) ";
					var specVersionRs = InnDatabase.ExecuteSelectCommand(sqlText, cmdPars);

					if (!specVersionRs.Eof)
					{
						var specVersionIds = new string[specVersionRs.RowsNumber];
						for (int i = 0; i <= specVersionRs.RowsNumber - 1; i++)
						{
							specVersionIds[i] = Conversions.ToString(specVersionRs["id"]);
							specVersionRs.MoveNext();
						}

						var inDom = XML.CreateNewXMLDocument(
							"<Item type='" + itemTypeName + "' action='purge' idlist='" + string.Join(",", specVersionIds) + "' />");
						var outDom = XML.CreateNewXMLDocument();
						PurgeItem(inDom, outDom, true);

						if (XML.HasAnyFault(outDom))
						{
							throw new InnovatorServerException(outDom);
						}
					}
					rs.MoveNext();
				}
			}
			else
			{
				//not versionable
				var inDom = XML.CreateNewXMLDocument(
					"<Item type='" + itemTypeName + "' action='delete' idlist='" + string.Join(",", ids) + "' />");
				var outDom = XML.CreateNewXMLDocument();
				PurgeItem(inDom, outDom, true);

				if (XML.HasAnyFault(outDom))
				{
					throw new InnovatorServerException(outDom);
				}
			}

		}

		void IDelete.DeleteItem(string itemTypeName, string[] ids)
		{
			DeleteItem(itemTypeName, ids);
		}

		/// <summary>
		/// Performs the same expansion as DeleteItem(string, string[]) but is driven by a request
		/// document. For versionable types, inDom is overwritten with a purge request for each
		/// config, so the caller's document changes. A null outDom is replaced by a local document
		/// the caller never sees, but failures still arrive as exceptions.
		/// </summary>
		internal void DeleteItemInternal(XmlDocument inDom, XmlDocument outDom)
		{
			if (inDom == null)
			{
				throw new ArgumentNullException("inDom");
			}
			if (outDom == null)
			{
				outDom = CreateXMLDocument();
			}

			// Ok is set up front, and PurgeItem overwrites outDom with its own result.
			MakeResponseMessage(outDom, "Ok");
			
			XmlDocument localXMLDom = inDom;
			XmlElement curDataItemNode;
			ItemTypeInfo itemType;

			curDataItemNode = CCO.XML.GetNotNullRequestItem(localXMLDom);
			itemType = CCO.Cache.GetItemTypeFromCache(curDataItemNode);
			string instanceDataTableName = InnDatabase.GetTableName(itemType.Instance_data);

			if (itemType.Is_versionable)
			{
				string sqlText = "";

				var itemCriteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", curDataItemNode);
				var cmdPars = new InnovatorDBCommandParameterCollection(itemCriteria);

				sqlText = "\r\nSELECT [ID] " +
							"\r\nFROM   " + instanceDataTableName + 
							"\r\nWHERE  " + itemCriteria.SqlClause;
				InnovatorDataSet rs = InnDatabase.ExecuteSelectCommand(sqlText, cmdPars);

				while (!rs.Eof)
				{
					cmdPars.Clear();
					cmdPars.Add("@id", InnovatorDataType.item_, Conversions.ToString(rs["id"]));

					sqlText = "\r\nSELECT [ID] " +
								"\r\nFROM   " + instanceDataTableName +
								"\r\nWHERE  [CONFIG_ID] = (SELECT [CONFIG_ID] " +
								"\r\n                      FROM   " + instanceDataTableName +
								"\r\n                      WHERE  [ID] = @id) ";
					InnovatorDataSet specVersionRs = InnDatabase.ExecuteSelectCommand(sqlText, cmdPars);

					if (!specVersionRs.Eof)
					{
						var specVersionIds = new string[specVersionRs.RowsNumber];
						for (int i = 0; i <= specVersionRs.RowsNumber - 1; i++)
						{
							specVersionIds[i] = Conversions.ToString(specVersionRs["id"]);
							specVersionRs.MoveNext();
						}

						localXMLDom.LoadXml("<Item type='" + itemType.Name + "' action='purge' idlist='" + string.Join(",", specVersionIds) + "' />");
						PurgeItem(localXMLDom, outDom, true);

						if (XML.HasAnyFault(outDom))
						{
							throw new InnovatorServerException(outDom);
						}
					}
					rs.MoveNext();
				}
			}
			else
			{
				PurgeItem(localXMLDom, outDom, true);

				if (XML.HasAnyFault(outDom))
				{
					throw new InnovatorServerException(outDom);
				}
			}
		}

		/// <summary>
		/// Public entry point with no result document; errors arrive only as exceptions.
		/// </summary>
		public void DeleteItem(XmlDocument passedItemDom)
		{
			DeleteItemInternal(passedItemDom, null);
		}

		/// <summary>
		/// Collects, for one target item type and one row, the names of properties to float and the
		/// old and current generation ids, added in pairs.
		/// </summary>
		private class InfoRequiredToPerformFloat
		{
			internal readonly List<string> PropsToFloat = new List<string>();

			internal readonly List<string> AllGenerationIds = new List<string>();
		}
		#endregion // private methods
	}
}
