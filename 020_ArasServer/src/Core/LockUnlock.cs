using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Aras.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;

namespace Aras.Server.Core
{
	internal class LockUnlock : CCProxy
	{
		#region LockingStuff

		internal LockUnlock(CallContext callContext) : base(callContext)
		{
		}

		/// <summary>
		/// This method locks a single item as referenced by criteria.
		/// </summary>
		/// <param name="xml">An XML helper object that has been initialized with the related data.</param>
		/// <param name="cache">A cache object to use for retrieving table name translations and rel type information.</param>
		/// <param name="variables">An object containing user environment variables.</param>
		/// <param name="errorLookup">A localization engine object used to localize error messages.</param>
		/// <param name="serverEvents">A Server Events object</param>
		/// <param name="getItemProxy">A reference to the server's GetItem object, needed to fetch non-prefetched information.</param>
		/// <param name="addItemProxy">A reference to the server's AddItem object, needed to add the item to the LockedItems table.</param>
		/// <param name="innovatorDatabase">A connection object to Innovator's DBMS.</param>
		/// <param name="permissions">(not required before 2010-09-10) Permissions object (used to check security).</param>
		/// <param name="itemType">Item type information for the item type that the item that should be locked belongs to.</param>
		/// <param name="itemCriteria">Selection criteria for the item that should be locked.</param>
		/// <param name="inItem">Item element from inDom with the request details.</param>
		/// <param name="responseDom">XML document to fill with unlocked item from the database</param>
		internal void LockItem(IInnovatorDatabase innovatorDatabase, XML xml, Cache cache, IVariables variables, IErrorLookup errorLookup, ServerEvents serverEvents, IGetItemProxy getItemProxy, IAddItemProxy addItemProxy, Permissions permissions,
			ItemTypeInfo itemType, ItemCriteria itemCriteria, XmlElement inItem, XmlDocument responseDom)
		{
			// The request item is copied into a separate document. Setting its id attribute for
			// each row in the event loops then leaves the caller's inItem untouched.
			XmlDocument iteminfoDom = XML.CreateNewXMLDocument();

			iteminfoDom.AppendChild(iteminfoDom.ImportNode(inItem, true));
			XmlElement item = xml.GetNotNullRequestItem(iteminfoDom);

			ItemTypeInfo lifeCycleStateItemType = cache.GetItemTypeFromCache(CriteriaType.Name, "Life Cycle State");
			string tableName = innovatorDatabase.GetTableName(itemType);
			string lifeCycleTableName = innovatorDatabase.GetTableName(lifeCycleStateItemType);

			// CANNOT_LOCK is read from the item's current life cycle state. When CURRENT_STATE is
			// null or matches no state, the subquery gives NULL, and the read below falls back to
			// false, so the item stays lockable.
			string sql = Environment.NewLine + "SELECT [ID], " + Environment.NewLine + "       (SELECT [SET_NOT_LOCKABLE] " + Environment.NewLine + "        FROM   " + lifeCycleTableName + Environment.NewLine +
						 "        WHERE  ID = " + tableName + ".CURRENT_STATE) AS [CANNOT_LOCK], " + Environment.NewLine + "       [LOCKED_BY_ID] " + Environment.NewLine + "FROM   " + tableName +
						 Environment.NewLine + "WHERE  " + itemCriteria.SqlClause;
			InnovatorDBCommandParameterCollection selectParameters = new InnovatorDBCommandParameterCollection(itemCriteria);
			InnovatorDataSet selectResult = innovatorDatabase.ExecuteSelectCommand(sql, selectParameters);

			// If the criteria match no row, the request fails as item-not-found instead of locking
			// nothing and returning success.
			if (selectResult.Eof)
			{
				throw ItemNotFoundException.Create(errorLookup, new FailedItemDetails(itemType.Name, itemCriteria));
			}

			XML.SetDoGetItemAttribute(cache, item);

			string itemTypeName = itemType.Name;
			string itemTypeId = itemType.Id;
			bool userUnlockOnLogout = itemType.Unlock_on_logout;

			bool doAfterGetProperties = XML.GetDoGetItemFlag(item);

			// ids is sized from RowsNumber and filled in the order rows are read. The second event
			// loop, the cache clear and the LockedItems rows all rely on this array.
			string[] ids = new string[selectResult.RowsNumber];

			for (int i = 0; i <= selectResult.RowsNumber - 1; i++)
			{
				string itemId = Conversions.ToString(selectResult["id"]);
				string lockedById = Conversions.ToString(selectResult["locked_by_id", null]);
				bool cannotLock = Conversions.ToBoolean(selectResult["cannot_lock", false]);
				ids[i] = itemId;

				// Every matched row is checked and gets its onBeforeLock event before any row is
				// updated; if a single row fails the check or its event throws, nothing is locked.
				ItemCouldBeLocked(variables, errorLookup, permissions, itemType, itemId, lockedById, cannotLock);

				item.SetAttribute("id", itemId);

				Dictionary<XmlDocument, object> ServerEventArgs = new Dictionary<XmlDocument, object>();
				// Each event call gets a fresh dictionary holding iteminfoDom, whose Item element
				// has just had its id attribute set to the current row, so handlers see one item
				// at a time even when the criteria match several rows.
				ServerEventArgs.Add(iteminfoDom, null);

				serverEvents.Execute(itemType, "onBeforeLock", EventSpecificData.None, ServerEventArgs, true);

				selectResult.MoveNext();
			}

			// The UPDATE reuses the same criteria and parameter collection as the SELECT above, so
			// it covers exactly the rows that were checked. It adds only @locked_by_id, which
			// holds the current user's id.
			sql = Environment.NewLine + "UPDATE " + tableName + Environment.NewLine + "SET    [LOCKED_BY_ID] = @locked_by_id " + Environment.NewLine + "WHERE  " + itemCriteria.SqlClause;
			selectParameters.Add("@locked_by_id", InnovatorDataType.item_, variables.GetUserID());
			innovatorDatabase.ExecuteSQL(sql, selectParameters);

			// Cached copies of the item type's rows would still show the old LOCKED_BY_ID, so they
			// are cleared before the after-lock events and the response read the items again.
			cache.ClearCachedItem(itemTypeName, ids);

			responseDom.LoadXml("<empty />");
			for (int i = 0; i <= ids.Length - 1; i++)
			{
				item.SetAttribute("id", ids[i]);

				Dictionary<XmlDocument, object> ServerEventArgs = new Dictionary<XmlDocument, object>();
				ServerEventArgs.Add(iteminfoDom, null);

				serverEvents.Execute(itemType, "onAfterLock", EventSpecificData.None, ServerEventArgs, true);
				// This advances selectResult, which the earlier loop already read to the end. The
				// loop itself runs over ids.
				selectResult.MoveNext();
			}

			if (doAfterGetProperties)
			{
				// The doGetItem flag was read from the request item after SetDoGetItemAttribute
				// had run, so the response is either the locked items or a plain "Ok." message.
				getItemProxy.FillItem(itemType, ids, null, null, null, null, null, responseDom);
			}
			else
			{
				xml.MakeResponseMessage(responseDom, "Ok.");
			}

			if (userUnlockOnLogout)
			{
				XmlDocument requestDom = xml.CreateXMLDocument();

				XmlDocument responseDom1 = xml.CreateXMLDocument();

				for (int i = 0; i <= ids.Length - 1; i++)
				{
					// One LockedItems row is added per locked item: source_id is the item,
					// source_type is its item type and related_id is the locking user.
					// UnlockAllLockedItems reads these rows back at logout.
					requestDom.LoadXml("<Item type='LockedItems' action='add' doGetItem='0'><source_id>" + ids[i] + "</source_id><source_type>" + itemTypeId + "</source_type><related_id>" + variables.GetUserID() +
									   "</related_id></Item>");
					addItemProxy.AddItemEx(requestDom, responseDom1, itemTypeName);
					// A fault in any add aborts the rest. The items have already been locked and
					// their after-lock events have already fired.
					if (XML.HasAnyFault(responseDom1))
					{
						throw new InnovatorServerException(responseDom1);
					}
				}
			}
		}

		/// <summary>
		/// This method locks a single item provided in the "Item" node of inDom.  This
		/// method should only be used when you are locking only a single item.  If you
		/// need to lock multiple items, use LockItem(string,string,string,XmlDocument).
		/// </summary>
		/// <param name="xml">An XML helper object.</param>
		/// <param name="cache">A cache object to use for retrieving table name translations and rel type information.</param>
		/// <param name="variables">An object containing user environment variables.</param>
		/// <param name="errorLookup">A localization engine object used to localize error messages.</param>
		/// <param name="serverEvents">A Server Events object</param>
		/// <param name="getItemProxy">A reference to the server's GetItem object, needed to fetch non-prefetched information.</param>
		/// <param name="addItemProxy">A reference to the server's AddItem object, needed to add the item to the LockedItems table.</param>
		/// <param name="innovatorDatabase">A connection object to Innovator's DBMS.</param>
		/// <param name="permissions">Used to check security</param>
		/// <param name="itemDom">An XML document with the Item element which needs to be locked.</param>
		/// <param name="responseDom">XML document to fill with unlocked item from the database</param>
		internal void LockItem(IInnovatorDatabase innovatorDatabase, XML xml, Cache cache, Variables variables, IErrorLookup errorLookup, ServerEvents serverEvents, IGetItemProxy getItemProxy, IAddItemProxy addItemProxy,
			Permissions permissions, XmlDocument itemDom, XmlDocument responseDom)
		{
			XmlElement item = xml.GetNotNullRequestItem(itemDom);

			ItemTypeInfo itemType = cache.GetItemTypeFromCache(item);
			ItemCriteria itemCriteria = new ItemCriteria(errorLookup, "[ID]", item);

			this.LockItem(innovatorDatabase, xml, cache, variables, errorLookup, serverEvents, getItemProxy, addItemProxy, permissions, itemType, itemCriteria, item, responseDom);
		}

		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		private bool ItemCouldBeUnlocked(IVariables variables, IErrorLookup errorLookup, ItemTypeInfo itemType, string id, string lockedById)
		{
			if (String.IsNullOrEmpty(lockedById))
			{
				throw ItemIsNotLockedException.Create(errorLookup, new FailedItemDetails(itemType.Name, CriteriaType.Id, id));
			}

			if (!Permissions.UserHasRootOrAdminIdentityInternal() && !String.Equals(lockedById, variables.GetUserID(), StringComparison.Ordinal))
			{
				throw ItemIsLockedBySomeoneElseException.Create(errorLookup, new FailedItemDetails(itemType.Name, CriteriaType.Id, id));
			}

			return true;
		}

		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		private void ItemCouldBeLocked(IVariables variables, IErrorLookup errorLookup, Permissions permissions, ItemTypeInfo itemType, string id, string lockedById, bool cannotLock)
		{
			string itemTypeName = itemType.Name;
			if (!string.IsNullOrEmpty(lockedById))
			{
				if (!String.Equals(lockedById, variables.GetUserID(), StringComparison.Ordinal))
				{
					throw ItemIsLockedBySomeoneElseException.Create(errorLookup, new FailedItemDetails(itemTypeName, CriteriaType.Id, id));
				}

				throw ItemIsAlreadyLockedException.Create(errorLookup, new FailedItemDetails(itemTypeName, CriteriaType.Id, id));
			}

			// Check to see if the user has permissions to lock this item.
			permissions.CheckPermissions(itemType, new string[] { id }, PermissionType.can_update);

			if (cannotLock)
			{
				throw new ItemCannotBeLockedException(errorLookup.Lookup("LockItem_SpecificItemCantBeLocked", itemTypeName, id), new FailedItemDetails(itemTypeName, CriteriaType.Id, id));
			}
		}

		#endregion

		#region UnlockingStuff

		/// <summary>
		/// Removes the LockedItems bookkeeping rows for these items of this type. If there are
		/// none, Delete is never called.
		/// </summary>
		private void UnlockOnLogout(IInnovatorDatabase innovatorDatabase, IDelete delete, string typeId, string[] idlist)
		{
			ItemCriteria unlockItemCriteria = new ItemCriteria(CCO.ErrorLookup, "[SOURCE_ID]", idlist);
			string sql = Environment.NewLine + "SELECT [ID] " + Environment.NewLine + "FROM   " + innovatorDatabase.GetTableName("LockedItems") + Environment.NewLine + "WHERE  [SOURCE_TYPE] = @type_id" + Environment.NewLine + "       AND " +
						 unlockItemCriteria.SqlClause;
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection(unlockItemCriteria);
			parameters.Add("@type_id", InnovatorDataType.item_, typeId);
			InnovatorDataSet variantResult = innovatorDatabase.ExecuteSelectCommand(sql, parameters);
			if (variantResult.Eof)
			{
				return;
			}
			// Sized from RowsNumber, which assumes the row count matches the number of rows the
			// loop below walks.
			string[] IDArr = new string [variantResult.RowsNumber];
			int i = 0;

			while (!variantResult.Eof)
			{
				IDArr[i] = Conversions.ToString(variantResult["id"]);
				i++;
				variantResult.MoveNext();
			}

			delete.DeleteItem("LockedItems", IDArr);
		}

		/// <summary>
		/// This method unlocks all locked items by a specific user.
		/// </summary>
		/// <param name="innovatorDatabase">A reference to the database layer object.</param>
		/// <param name="xml">An XML helper object.</param>
		/// <param name="cache">A cache object to use.</param>
		/// <param name="variables">An object containing user environment variables.</param>
		/// <param name="errorLookup">A localization engine object used to localize error messages.</param>
		/// <param name="serverEvents">A Server Events object</param>
		/// <param name="delete">A reference to the server's Delete object, needed to remove items from the LockedItems table.</param>
		internal void UnlockAllLockedItems(IInnovatorDatabase innovatorDatabase, XML xml, Cache cache, Variables variables, IErrorLookup errorLookup, ServerEvents serverEvents, IDelete delete)
		{
			string tableName = innovatorDatabase.GetTableName("LockedItems");
			string commandString = "SELECT li.SOURCE_ID itemID, li.SOURCE_TYPE itemTypeId FROM " + tableName + " li\r\nWHERE li.RELATED_ID = @id";
			InnovatorDBCommandParameterCollection selectParameters = new InnovatorDBCommandParameterCollection();
			selectParameters.Add("@id", InnovatorDataType.item_, variables.GetUserID());

			InnovatorDataSet resultSet;

			resultSet = innovatorDatabase.ExecuteSelectCommand(commandString, selectParameters);


			// Groups the user's locked items by item type id so that each type is unlocked in one
			// batch. Rows with an empty item id or type id are skipped.
			Dictionary<string, List<string>> typesIDs = new Dictionary<string, List<string>>();

			while (!resultSet.Eof)
			{
				string itemId = Conversions.ToString(resultSet["itemID", ""]);
				string itemTypeId = Conversions.ToString(resultSet["itemTypeId", ""]);
				if (!String.IsNullOrEmpty(itemId) && !String.IsNullOrEmpty(itemTypeId))
				{
					List<string> typeIDs = null;
					if (!typesIDs.TryGetValue(itemTypeId, out typeIDs))
					{
						typeIDs = new List<string>();
						typesIDs.Add(itemTypeId, typeIDs);
					}
					typeIDs.Add(itemId);
				}
				resultSet.MoveNext();
			}

			foreach (var typeId in typesIDs.Keys)
			{
				List<string> ids = null;
				ids = typesIDs[typeId];

				var itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, typeId);

				// Goes through the regular unlock path with no known lock holder, so each item is
				// re-read from the database and checked by ItemCouldBeUnlocked. Items locked by
				// this user pass that check.
				CCO.LockUnlock.UnlockItems(innovatorDatabase, xml, cache, variables, errorLookup, serverEvents, delete, itemType, ids);
			}
		}

		/// <summary>
		/// This method unlocks a single item whose information is provided in the Item node
		/// of one of the parameters.
		/// </summary>
		/// <param name="xml">An XML helper object.</param>
		/// <param name="cache">A cache object to use for retrieving table name translations and rel type information.</param>
		/// <param name="variables">An object containing user environment variables.</param>
		/// <param name="errorLookup">A localization engine object used to localize error messages.</param>
		/// <param name="serverEvents">A Server Events object</param>
		/// <param name="delete">A reference to the server's Delete object, needed to remove items from the LockedItems table.</param>
		/// <param name="innovatorDatabase">A connection object to Innovator's DBMS.</param>
		/// <param name="itemType">Item type information for the item type that the item that should be unlocked belongs to.</param>
		/// <param name="id">The unique ID of the item that should be unlocked.</param>
		/// <param name="lockedById">The item ID of the Identity that the item is locked by.</param>
		/// <param name="itemDOM">An XML document which contains the Item node of the item that should be unlocked.</param>
		internal void UnlockItem(IInnovatorDatabase innovatorDatabase, XML xml, Cache cache, Variables variables, IErrorLookup errorLookup,
			ServerEvents serverEvents, IDelete delete, ItemTypeInfo itemType, string id, string lockedById, XmlDocument itemDom)
		{
			Dictionary<string, string> itemIdsAndLockedById = new Dictionary<string, string>();
			itemIdsAndLockedById.Add(id, lockedById);

			// If itemDOM is null, we need to create it and fill it based on the rest of the parameters; otherwise, we can assume it's already properly formatted.
			this.UnlockItems(innovatorDatabase, xml, cache, variables, errorLookup, serverEvents, delete, itemType, itemIdsAndLockedById, itemDom);
		}

		/// <summary>
		/// This method unlocks a single item as referenced by criteria contained in the Item node of itemDOM.
		/// </summary>
		/// <param name="xml">An XML helper object.</param>
		/// <param name="cache">A cache object to use for retrieving table name translations and rel type information.</param>
		/// <param name="variables">An object containing user environment variables.</param>
		/// <param name="errorLookup">A localization engine object used to localize error messages.</param>
		/// <param name="serverEvents">A Server Events object</param>
		/// <param name="delete">A reference to the server's Delete object, needed to remove items from the LockedItems table.</param>
		/// <param name="innovatorDatabase">A connection object to Innovator's DBMS.</param>
		/// <param name="getItemProxy">(Optional, required if unlocking a single item) Because the Get properties mechanism might need to be called from this method, we need an object reference in case we need to call it.</param>
		/// <param name="itemDom">An XML document which contains the Item node of the item that should be unlocked.</param>
		/// <param name="responseDom">XML document to fill with unlocked item from the database</param>
		internal void UnlockItem(IInnovatorDatabase innovatorDatabase, XML xml, Cache cache, Variables variables, IErrorLookup errorLookup, ServerEvents serverEvents,
			IGetItemProxy getItemProxy, IDelete delete, XmlDocument itemDom, XmlDocument responseDom)
		{
			XmlElement itemElement = xml.GetNotNullRequestItem(itemDom);
			ItemTypeInfo itemType = cache.GetItemTypeFromCache(itemElement);

			ItemCriteria itemCriteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", itemElement);

			IInnovatorDataSet dataSet =
				DB.GetItemInfoFromDatabase(
					InnDatabase
					, CCO.ErrorLookup
					, itemType
					, new[] {
						"id", "locked_by_id"
					}
					, itemCriteria);

			var itemLockedByList = new Dictionary<string, string>(dataSet.RowsNumber);

			while (!dataSet.Eof)
			{
				string id = Conversions.ToString(dataSet["id"]);
				string lockedById = Conversions.ToString(dataSet["locked_by_id", null]);
				// If the same id appears again, Add throws only when the lock value differs. A
				// duplicate with the same value is skipped.
				if (!itemLockedByList.ContainsKey(id) || (itemLockedByList[id] != lockedById))
				{
					itemLockedByList.Add(id, lockedById);
				}
				dataSet.MoveNext();
			}



			this.UnlockItems(innovatorDatabase, xml, cache, variables, errorLookup, serverEvents, delete, itemType, itemLockedByList, itemDom);

			// A fresh copy is fetched only for a single-id request that asked for doGetItem. Any
			// other criteria produce an "Ok." message.
			if ((itemCriteria.CriteriaType == ItemCriteriaType.Id) && XML.GetDoGetItemFlag(itemElement))
			{
				// if the criteria is [ID], then we can do a get item on the [ID]... which is the second
				// parameter of the search criteria.
				getItemProxy.GetSingleItem(itemType.Name, itemCriteria.ParamValue, null, responseDom);
			}
			else
			{
				xml.MakeResponseMessage(responseDom, "Ok.");
			}
		}

		/// <summary>
		/// This method unlocks multiple items as referenced by criteria.
		/// </summary>
		/// <param name="xml">An XML helper object.</param>
		/// <param name="cache">A cache object to use for retrieving table name translations and rel type information.</param>
		/// <param name="variables">An object containing user environment variables.</param>
		/// <param name="errorLookup">A localization engine object used to localize error messages.</param>
		/// <param name="serverEvents">A Server Events object</param>
		/// <param name="delete">A reference to the server's Delete object, needed to remove items from the LockedItems table.</param>
		/// <param name="innovatorDatabase">A connection object to Innovator's DBMS.</param>
		/// <param name="itemType">Item type information for the item type that the item that should be unlocked belongs to.</param>
		/// <param name="idlist">A list of Item IDs of the item(s) that should be unlocked.</param>
		internal void UnlockItems(IInnovatorDatabase innovatorDatabase, XML xml, Cache cache, IVariables variables, IErrorLookup errorLookup, ServerEvents serverEvents, IDelete delete, ItemTypeInfo itemType, IList<string> idlist)
		{
			this.UnlockItems(innovatorDatabase, xml, cache, variables, errorLookup, serverEvents, delete, itemType, idlist, null);
		}

		/// <summary>
		/// This method unlocks multiple items as referenced by criteria.
		/// </summary>
		/// <param name="xml">An XML helper object.</param>
		/// <param name="cache">A cache object to use for retrieving table name translations and rel type information.</param>
		/// <param name="variables">An object containing user environment variables.</param>
		/// <param name="errorLookup">A localization engine object used to localize error messages.</param>
		/// <param name="serverEvents">A Server Events object</param>
		/// <param name="delete">A reference to the server's Delete object, needed to remove items from the LockedItems table.</param>
		/// <param name="innovatorDatabase">A connection object to Innovator's DBMS.</param>
		/// <param name="itemType">Item type information for the item type that the item that should be unlocked belongs to.</param>
		/// <param name="idlist">A list of Item IDs of the item(s) that should be unlocked.</param>
		/// <param name="inDom">(optional) inDom is passed to a stored procedure, which then can use it for auditing purposes.  If this is null, we need to create it and fill it based on the rest of the parameters; otherwise, we can assume it's already properly formatted.</param>
		internal void UnlockItems(IInnovatorDatabase innovatorDatabase, XML xml, Cache cache, IVariables variables, IErrorLookup errorLookup, ServerEvents serverEvents, IDelete delete, ItemTypeInfo itemType, IList<string> idlist, XmlDocument inDom)
		{
			// A null lock holder marks an item as unknown. The main overload then reads
			// LOCKED_BY_ID from the table for it before checking.
			Dictionary<string, string> itemIdsAndLockedById = new Dictionary<string, string>(idlist.Count);
			for (int i = 0; i <= idlist.Count - 1; i++)
			{
				itemIdsAndLockedById[idlist[i]] = null;
			}

			this.UnlockItems(innovatorDatabase, xml, cache, variables, errorLookup, serverEvents, delete, itemType, itemIdsAndLockedById, inDom);
		}

		/// <summary>
		/// This method unlocks multiple items as referenced by criteria.
		/// </summary>
		/// <param name="xml">An XML helper object.</param>
		/// <param name="cache">A cache object to use for retrieving table name translations and rel type information.</param>
		/// <param name="variables">An object containing user environment variables.</param>
		/// <param name="serverEvents">A Server Events object</param>
		/// <param name="delete">A reference to the server's Delete object, needed to remove items from the LockedItems table.</param>
		/// <param name="innovatorDatabase">A connection object to Innovator's DBMS.</param>
		/// <param name="itemType">Item type information for the item type that the item that should be unlocked belongs to.</param>
		/// <param name="itemIdsAndLockedById">Dictionary of item ids with key = item id and values = id of the Identity that the item is locked by.</param>
		/// <param name="itemDom">(optional) If this is null, we need to create it and fill it based on the rest of the parameters; otherwise, we can assume it's already properly formatted.</param>
		internal void UnlockItems(IInnovatorDatabase innovatorDatabase, XML xml, Cache cache, IVariables variables, IErrorLookup errorLookup,
			ServerEvents serverEvents, IDelete delete, ItemTypeInfo itemType, Dictionary<string, string> itemIdsAndLockedById, XmlDocument itemDom = null)
		{
			string itemTypeName = itemType.Name;
			string itemTable = innovatorDatabase.GetTableName(itemType);
			string itemTypeId = itemType.Id;

			List<string> idsToUnlock = new List<string>(itemIdsAndLockedById.Count);
			List<string> idsThatDontNeedUnlocking = new List<string>(itemIdsAndLockedById.Count);

			foreach (var item in itemIdsAndLockedById)
			{
				string itemId = item.Key;
				string lockedById = item.Value;

				// An empty value means the lock holder is unknown, not that the item is free. The
				// item is re-read below, and if it really is unlocked it fails with
				// ItemIsNotLocked.
				if (String.IsNullOrEmpty(lockedById))
				{   //item not locked
					idsThatDontNeedUnlocking.Add(itemId);
				}
				else if (ItemCouldBeUnlocked(variables, errorLookup, itemType, id: itemId, lockedById: lockedById))
				{
					idsToUnlock.Add(itemId);
				}
			}

			string commandString = null;
			InnovatorDBCommandParameterCollection selectParameters = new InnovatorDBCommandParameterCollection();

			if (idsThatDontNeedUnlocking.Count > 0)
			{
				ItemCriteria itemCriteria2 = new ItemCriteria(CCO.ErrorLookup, "[ID]", idsThatDontNeedUnlocking);

				commandString = Environment.NewLine + "SELECT [ID], " + Environment.NewLine + "       [LOCKED_BY_ID] " + Environment.NewLine + "FROM   " + itemTable + Environment.NewLine + "WHERE  " +
					itemCriteria2.SqlClause;

				selectParameters.Add(itemCriteria2);

				var result = innovatorDatabase.ExecuteSelectCommand(commandString, selectParameters);

				while (!result.Eof)
				{
					string itemId = Conversions.ToString(result["id"]);
					string lockedById = Conversions.ToString(result["locked_by_id", null]);

					if (ItemCouldBeUnlocked(variables, errorLookup, itemType, id: itemId, lockedById: lockedById))
					{
						idsToUnlock.Add(itemId);
					}

					result.MoveNext();
				}
			}

			XmlElement itemElement = null;

			// With no request document supplied, a bare Item element of this type is built so that
			// event handlers still get an item with an id.
			if (itemDom == null)
			{
				itemDom = XML.CreateNewXMLDocument();
				itemDom.LoadXml("<Item type='" + itemType.Name + "' />");
				itemElement = itemDom.DocumentElement;
			}
			else
			{
				itemElement = xml.GetNotNullRequestItem(itemDom);
			}

			// Before-unlock events run for every key in itemIdsAndLockedById, and any handler may
			// throw to cancel the whole unlock before the UPDATE.
			foreach (var item in itemIdsAndLockedById)
			{
				itemElement.SetAttribute("id", item.Key);

				Dictionary<XmlDocument, object> serverEventArgs = new Dictionary<XmlDocument, object>();
				serverEventArgs.Add(itemDom, null);

				serverEvents.Execute(itemType, "onBeforeUnlock", EventSpecificData.None, serverEventArgs, true);
			}

			ItemCriteria itemCriteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", idsToUnlock);

			selectParameters.Clear();
			selectParameters.Add(itemCriteria);
			selectParameters.Add("@db_null", InnovatorDataType.item_, System.DBNull.Value);

			string updateNewVersionOnUnlock = " [LOCKED_BY_ID] = @db_null";

			// The item type may add an extra SET clause for versioning, and it puts its own
			// parameters into selectParameters. That is why the collection is cleared and rebuilt
			// just before this call.
			string getNewVersionForUnlockedItem = itemType.GetSqlToSetNewVersionValueForUnlockedItem(selectParameters);
			if (!String.IsNullOrEmpty(getNewVersionForUnlockedItem))
			{
				updateNewVersionOnUnlock += "," + getNewVersionForUnlockedItem;
			}

			commandString = "UPDATE " + itemTable + Environment.NewLine + "SET    " + updateNewVersionOnUnlock + Environment.NewLine + "WHERE  " + itemCriteria.SqlClause;

			innovatorDatabase.ExecuteSQL(commandString, selectParameters);

			string UserId = variables.GetUserID();

			foreach (var item in itemIdsAndLockedById)
			{
				string id = item.Key;

				// The relationship-type list depends only on the item type, so it is the same on
				// every pass of this loop.
				RelTypesList relTypes = cache.GetRelTypesListFromCache(itemTypeId, false);
				RelationshipTypeInfo relTypeRow = null;
				ItemTypeInfo relatedItemType = null;
				ItemTypeInfo relationshipType = null;

				selectParameters.Clear();
				selectParameters.Add("@id", InnovatorDataType.item_, id);
				selectParameters.Add("@user_id", InnovatorDataType.item_, UserId);

				// Only relationships whose related item type is dependent are followed. Rows with
				// no related type, or whose type is not cached, are skipped.
				for (int j = 0; j <= relTypes.Count - 1; j++)
				{
					relTypeRow = relTypes[j];

					if (String.IsNullOrEmpty(relTypeRow.Related_id))
						continue;

					relatedItemType = cache.GetItemTypeFromCache(CriteriaType.Id, relTypeRow.Related_id);
					if (relatedItemType == null)
						continue;

					if (!relatedItemType.Is_dependent)
						continue;

					relationshipType = cache.TryGetItemTypeFromCache(CriteriaType.Id, relTypeRow.Relationship_id);
					if (relationshipType == null)
						continue;

					var tableName = innovatorDatabase.GetTableName(relatedItemType.Instance_data);
					var relationshiptableName = innovatorDatabase.GetTableName(relationshipType.Instance_data);

					commandString = Environment.NewLine + "SELECT [ID], " + Environment.NewLine + "       [LOCKED_BY_ID] " + Environment.NewLine + "FROM   {0} " + Environment.NewLine + "WHERE  [ID] IN (SELECT [RELATED_ID] " +
						Environment.NewLine + "                FROM   {1} " + Environment.NewLine + "                WHERE  [SOURCE_ID] = @id) " + Environment.NewLine + "       AND [LOCKED_BY_ID] {2} ";

					// Root and admin users cascade to dependent items locked by anyone. Other
					// users cascade only to items they hold themselves, so the recursive call
					// never meets someone else's lock.
					commandString = String.Format(System.Globalization.CultureInfo.InvariantCulture, commandString, tableName,
												  relationshiptableName, Permissions.UserHasRootOrAdminIdentityInternal() ? "IS NOT NULL" : "= @user_id");

					var dependentRelatedItemsDataSet = innovatorDatabase.ExecuteSelectCommand(commandString, selectParameters);

					if (dependentRelatedItemsDataSet.Eof) continue;

					var lockedDependentRelatedItemsWithIds = new Dictionary<string, string>(dependentRelatedItemsDataSet.RowsNumber);
					while (!dependentRelatedItemsDataSet.Eof)
					{
						lockedDependentRelatedItemsWithIds[Aras.VisualBasic.CompilerServices.Conversions.ToString(dependentRelatedItemsDataSet["id"])] =
							Aras.VisualBasic.CompilerServices.Conversions.ToString(dependentRelatedItemsDataSet["locked_by_id"]);
						dependentRelatedItemsDataSet.MoveNext();
					}

					// No itemDom is passed, since the dependent items are unlocked automatically.
					UnlockItems(innovatorDatabase, xml, cache, variables, errorLookup, serverEvents, delete, relatedItemType, lockedDependentRelatedItemsWithIds, null);
				}
			}

			foreach (var item in itemIdsAndLockedById)
			{
				itemElement.SetAttribute("id", item.Key);

				Dictionary<XmlDocument, object> serverEventArgs = new Dictionary<XmlDocument, object>();
				serverEventArgs.Add(itemDom, null);

				serverEvents.Execute(itemType, "onAfterUnlock", EventSpecificData.None, serverEventArgs, true);
			}

			cache.ClearCachedItem(itemTypeName, itemIdsAndLockedById.Keys.ToArray<string>());

			// LockedItems rows are removed only for types that track unlock-on-logout, the same
			// condition under which LockItem adds them.
			if (itemType.Unlock_on_logout)
			{
				this.UnlockOnLogout(innovatorDatabase, delete, itemTypeId, itemIdsAndLockedById.Keys.ToArray<string>());
			}
		}

		#endregion UnlockingStuff

		#region Powers

		/// <summary>
		/// This method determines whether the specified item is locked by anyone.
		/// </summary>
		/// <param name="cache">A cache object to use for retrieving table name translations and rel type information.</param>
		/// <param name="variables">An object containing user environment variables.</param>
		/// <param name="errorLookup">A localization engine object used to localize error messages.</param>
		/// <param name="innovatorDatabase">A connection object to Innovator's DBMS.</param>
		/// <param name="itemTypeId">The ID of the Item Type table of the item whose lock status you want to determine</param>
		/// <param name="itemId">The unique ID of the item to determine the lock status of.</param>
		/// <param name="outDom">An XML document containing a Result node that begins with ERR if an error occurs.</param>
		/// <returns>True if the specified item is locked by anyone; false if not.</returns>
		internal bool IsLocked(IInnovatorDatabase innovatorDatabase, Cache cache, IVariables variables, IErrorLookup errorLookup, string itemTypeId, string itemId, XmlDocument outDom)
		{
			outDom.LoadXml("<empty />");

			ItemTypeInfo itemType = cache.GetItemTypeFromCache(CriteriaType.Id, itemTypeId);

			return this.isLocked_implementation(innovatorDatabase, cache, variables, errorLookup, itemType, itemId, null);
		}

		/// <summary>
		/// Determines whether the specified item is locked by anyone.  If you know the ID of the Identity that has locked the item,
		/// you can pass it to lockedById to speed the process of determining the lock status, removing a database query.
		/// </summary>
		/// <param name="cache">A cache object to use for retrieving table name translations and rel type information.</param>
		/// <param name="variables">An object containing user environment variables.</param>
		/// <param name="errorLookup">A localization engine object used to localize error messages.</param>
		/// <param name="innovatorDatabase">A connection object to Innovator's DBMS.</param>
		/// <param name="itemType">The ID of the Item Type table of the item whose lock status you want to determine</param>
		/// <param name="itemId">The unique ID of the item to determine the lock status of</param>
		/// <param name="lockedById">The ID of the Identity that has locked the item, as determined by "locked_by_id" property.</param>
		/// <returns>True if the specified item is locked by anyone; false if not.</returns>
		internal bool IsLocked(IInnovatorDatabase innovatorDatabase, Cache cache, IVariables variables, IErrorLookup errorLookup, ItemTypeInfo itemType, string itemId, string lockedById)
		{
			return this.isLocked_implementation(innovatorDatabase, cache, variables, errorLookup, itemType, itemId, lockedById);
		}

		private bool isLocked_implementation(IInnovatorDatabase innovatorDatabase, Cache cache, IVariables variables, IErrorLookup errorLookup, ItemTypeInfo itemType, string itemId, string lockedById)
		{
			string itemTypeName = itemType.Name;
			string instanceTableName = innovatorDatabase.GetTableName(itemType.Instance_data);

			bool isDepentdent = itemType.Is_dependent;
			bool isRelationship = itemType.Is_relationship;

			string commandString = null;
			IInnovatorDataSet dataSet = null;

			// If no lock holder is passed, one query fills it in. A missing row or a NULL value
			// reads as an empty string.
			if (String.IsNullOrEmpty(lockedById))
			{
				dataSet = DB.GetItemInfoFromDatabase(innovatorDatabase, CCO.ErrorLookup, itemType, new string[] { "locked_by_id" }, new ItemCriteria(CCO.ErrorLookup, "id", new string[] { itemId }));
				lockedById = Conversions.ToString(dataSet["locked_by_id", ""]);
			}

			// Returns true only when the item itself is locked by the current user. A lock held by
			// anyone else falls through to the parent checks below, so the result depends on the
			// source chain rather than on this item's own lock.
			if (String.Equals(lockedById, variables.GetUserID(), StringComparison.Ordinal))
			{
				return true;
			}

			InnovatorDBCommandParameterCollection selectParameters = new InnovatorDBCommandParameterCollection();
			selectParameters.Add("@id", InnovatorDataType.item_, itemId);

			string relatedItemId = null;
			string relatedItemTypeName = null;
			RelationshipTypeInfo relatedItemType = null;

			// A relationship item defers to its source item. A RelationshipType item defers to the
			// source of the relationship type. The check then recurses up the chain, one level per
			// relationship.
			if (isRelationship)
			{
				if (String.Equals(itemTypeName, "RelationshipType", StringComparison.Ordinal))
				{
					relatedItemType = cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Id, itemId);
					relatedItemId = relatedItemType.Source_id;

					if (String.IsNullOrEmpty(relatedItemId))
					{
						return true;
					}
				}
				else
				{
					commandString = Environment.NewLine + "SELECT [SOURCE_ID] " + Environment.NewLine + "FROM   " + instanceTableName + Environment.NewLine + "WHERE  [ID] = @id ";
					dataSet = innovatorDatabase.ExecuteSelectCommand(commandString, selectParameters);
					relatedItemId = Conversions.ToString(dataSet["source_id"]);
				}

				if (String.IsNullOrEmpty(relatedItemId))
				{
					return false;
				}

				relatedItemType = cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Name, itemType.Name);
				relatedItemTypeName = relatedItemType.Parent_itemtype_name;

				// A relationship type with no parent item type name is treated as locked.
				if (String.IsNullOrEmpty(relatedItemTypeName))
				{
					return true;
				}
			}
			else if (isDepentdent)
			{
				selectParameters.Clear();
				selectParameters.Add("@id", InnovatorDataType.item_, itemType.Id);

				commandString = Environment.NewLine + "SELECT i.[NAME]          AS [SOURCE_TYPE], " + Environment.NewLine + "       i.[INSTANCE_DATA] AS [INSTANCE_DATA], " + Environment.NewLine +
					"       i.[ID]            AS [ID] " + Environment.NewLine + "FROM   " + innovatorDatabase.GetTableName("ITEMTYPE") + " AS i, " + Environment.NewLine + "       " +
					innovatorDatabase.GetTableName("RELATIONSHIPTYPE") + " AS rt " + Environment.NewLine + "WHERE  rt.[RELATED_ID] = @id " + Environment.NewLine + "       AND rt.[RELATIONSHIP_ID] = i.[ID] ";

				dataSet = innovatorDatabase.ExecuteSelectCommand(commandString, selectParameters);

				string relatedSourceTypeName;
				string relatedInstanceTableName;
				while (!dataSet.Eof)
				{
					// The value passed as relatedSourceTypeName is the relationship item type's
					// name. AnySourceIsLocked looks it up by name.
					relatedSourceTypeName = Conversions.ToString(dataSet["source_type"]);
					relatedInstanceTableName = Conversions.ToString(dataSet["instance_data"]);

					if (this.AnySourceIsLocked(innovatorDatabase, cache, variables, errorLookup, relatedSourceTypeName, relatedInstanceTableName, itemId))
					{
						return true;
					}

					dataSet.MoveNext();
				}

				return false;
			}
			else
			{
				return false;
			}

			itemType = cache.GetItemTypeFromCache(CriteriaType.Name, relatedItemTypeName);

			return this.isLocked_implementation(innovatorDatabase, cache, variables, errorLookup, itemType, relatedItemId, null);
		}

		private bool AnySourceIsLocked(IInnovatorDatabase innovatorDatabase, Cache cache, IVariables variables, IErrorLookup errorLookup, string relationshipId,
			string relationshipInstanceData, string relatedItemId)
		{
			RelationshipTypeInfo relatedItem = cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Name, relationshipId);
			string relatedItemTypeName = relatedItem.Parent_itemtype_name;

			ItemTypeInfo itemType = cache.GetItemTypeFromCache(CriteriaType.Name, relatedItemTypeName);

			string commandString = Environment.NewLine + "SELECT [SOURCE_ID], " + Environment.NewLine + "       [ID] " + Environment.NewLine + "FROM   " + innovatorDatabase.GetTableName(relationshipInstanceData) +
				Environment.NewLine + "WHERE  [RELATED_ID] = @related_id";

			InnovatorDBCommandParameterCollection selectParameters = new InnovatorDBCommandParameterCollection();
			selectParameters.Add("@related_id", InnovatorDataType.item_, relatedItemId);

			IInnovatorDataSet dataSet = innovatorDatabase.ExecuteSelectCommand(commandString, selectParameters);

			while (!dataSet.Eof)
			{
				string sourceId = Conversions.ToString(dataSet["source_id"]);

				if (this.isLocked_implementation(innovatorDatabase, cache, variables, errorLookup, itemType, sourceId, null))
				{
					return true;
				}

				dataSet.MoveNext();
			}

			return false;
		}

		/// <summary>
		/// This method determines whether the specified item is locked by any identity besides "Root" and "Admin".  This method
		/// also checks the lock status of the itemType and all of its source items.
		/// </summary>
		/// <param name="cache">A cache object to use for retrieving table name translations and rel type information.</param>
		/// <param name="errorLookup">A localization engine object used to localize error messages.</param>
		/// <param name="innovatorDatabase">A connection object to Innovator's DBMS.</param>
		/// <param name="itemTypeId">Item Type Table ID of the item to be locked.</param>
		/// <param name="itemId">The unique ID of the item to be locked.</param>
		/// <returns>True if any item as specified is locked by anyone; false if not.</returns>
		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		internal bool IsLockedByAny(IInnovatorDatabase innovatorDatabase, Cache cache, IErrorLookup errorLookup, string itemTypeId, string itemId)
		{
			InnovatorDBCommandParameterCollection selectParameters = new InnovatorDBCommandParameterCollection();
			selectParameters.Add("@id", InnovatorDataType.item_, itemId);

			ItemTypeInfo itemType;
			InnovatorDataSet itemResult;
			RelationshipTypeInfo relTypeInfo;

			do
			{
				itemType = cache.GetItemTypeFromCache(CriteriaType.Id, itemTypeId);

				itemResult = DB.GetItemInfoFromDatabase(InnDatabase, CCO.ErrorLookup, itemType, new string[] { "locked_by_id" }, new ItemCriteria(CCO.ErrorLookup, "id", new string[] { itemId }));

				if (!itemResult.IsNull("LOCKED_BY_ID"))
				{
					return true;
				}

				if (!itemType.Is_relationship)
				{
					return false;
				}

				relTypeInfo = cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.RelationshipType, itemType.Name);
				itemResult = DB.GetItemInfoFromDatabase(InnDatabase, CCO.ErrorLookup, itemType, new string[] { "source_id" }, new ItemCriteria(CCO.ErrorLookup, "id", new string[] { itemId }));
				// The next pass checks the relationship's source item, which is an item of
				// the source type. The loop stops when Source_id is empty.
				itemId = Conversions.ToString(itemResult["source_id", ""]);
				itemTypeId = relTypeInfo.Source_id;
			} while (!String.IsNullOrEmpty(itemTypeId));

			// Reached only when the chain ends at an empty source type, and that case is reported
			// as locked.
			return true;
		}

		#endregion Powers
	}
}
