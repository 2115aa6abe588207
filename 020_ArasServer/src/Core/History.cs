/*
 * Records item history in two phases around an action. BeforeAction reads each item's lifecycle
 * state and history container, picks the history template that governs the item, snapshots its
 * tracked column values and creates any missing History Container items. It then parks a per-item
 * record in _historyStorage, keyed by item id and action name. AfterAction takes those records
 * back out, reads the columns again and, for each template that covers the action, writes one
 * History item whose comments hold the action text and the property changes. Both calls must be
 * made for the same ids and action on the same History instance, and AddHistory runs both phases
 * for an explicit request.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Data;
using System.Web;
using System.Linq;
using System.Text;
using Aras.VisualBasic;
using Aras.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;
using System.Globalization;
using Aras.Server.Core;
using Aras.Server.Security;

namespace Aras.Server.Core
{
	internal class History : IHistory
	{
		/// <summary>
		/// Per-item state shared by both phases. The same instance sits in _historyStorage and in
		/// the dictionaries given to GetInfoFromDb and AddHistoryContainers, so values set there
		/// are what GetDifference later reads.
		/// </summary>
		private class BeforeActionHandledItem
		{
			internal readonly string ItemId;
			internal string ActionId;
			internal readonly string ConfigId;
			internal readonly string ItemKeyedName;
			internal string HistoryTemplateId;
			internal string HistoryContainerId;
			/// <summary>
			/// Parallel to StdPropNamesPropNamesInHistory: the property at index i here is copied
			/// to the History property at the same index, so "generation" becomes "item_version".
			/// These are always selected, whether or not they are tracked.
			/// </summary>
			internal static readonly string[] StdPropNames = new string[] {
				"state",
				"major_rev",
				"generation",
				"id"
			};
			internal static readonly string[] StdPropNamesPropNamesInHistory = new string[] {
				"item_state",
				"item_major_rev",
				"item_version",
				"item_id"
			};

			/// <summary>
			/// Column values of one row, in the same order as Properties; see GetInfoFromDb.
			/// </summary>
			internal Array AfterActionItem;
			internal Array BeforeActionItem;
			/// <summary>
			/// Starts empty, so GetDifference compares nothing for an item whose row was never
			/// read.
			/// </summary>
			internal PropertyInfo[] Properties = new PropertyInfo[0];

			internal BeforeActionHandledItem(string itemId, string configId, string itemKeyedName, string historyContainerId)
			{
				ItemId = itemId;
				ConfigId = configId;
				ItemKeyedName = itemKeyedName;
				HistoryContainerId = historyContainerId;
			}
		}

		/// <summary>
		/// Named values that fill "{name}" placeholders in a history action's comment text.
		/// Subclasses fix the names, and AddHistory overwrites the values by index.
		/// </summary>
		internal class ActionCommentParams
		{
			protected List<string> ParamNames = new List<string>();
			protected List<string> ParamValues = new List<string>();

			protected ActionCommentParams(string paramName, string paramVal)
			{
				ParamNames.Add(paramName);
				ParamValues.Add(paramVal);
			}

			protected ActionCommentParams(string paramName, string paramVal, string paramName2, string paramVal2)
			{
				ParamNames.Add(paramName);
				ParamValues.Add(paramVal);
				ParamNames.Add(paramName2);
				ParamValues.Add(paramVal2);
			}

			/// <summary>
			/// Replaces each "{name}" in turn, and a null or empty value removes the placeholder.
			/// Example: the pattern "Promoted: {comments}" with comments "ok" gives "Promoted: ok",
			/// and with comments null gives "Promoted: ". A null pattern becomes "" when there is
			/// at least one parameter, but stays null when there are none.
			/// </summary>
			internal string ApplyToPattern(string pattern)
			{
				var result = pattern;
				string name = null, value = null;
				for (var i = 0; i <= ParamNames.Count - 1; i++)
				{
					name = ParamNames[i];
					value = ParamValues[i];

					if (String.IsNullOrEmpty(result))
					{
						result = "";
					}
					if (String.IsNullOrEmpty(name))
					{
						name = "";
					}
					if (String.IsNullOrEmpty(value))
					{
						value = "";
					}

					result = result.Replace("{" + name + "}", value);
				}

				return result;
			}

			internal int Count
			{
				get
				{
					return ParamNames.Count;
				}
			}

			internal String GetName(int paramIndx)
			{
				return ParamNames[paramIndx];
			}

			internal void SetValue(int paramIndx, string value)
			{
				ParamValues[paramIndx] = value;
			}
		}

		internal class PromoteParams : ActionCommentParams
		{
			internal PromoteParams(string comments)
				: base("comments", comments) { }
		}

		internal class ResetLifeCycleStateParams : ActionCommentParams
		{
			internal ResetLifeCycleStateParams(string oldState, string newState)
				: base("old_state", oldState, "new_state", newState) { }
		}

		internal class SetDefaultLifecycle : ActionCommentParams
		{
			internal SetDefaultLifecycle(string oldLifecycle, string newLifecycle)
				: base("old_lifecycle", oldLifecycle, "new_lifecycle", newLifecycle) { }
		}

		internal class FormViewParams : ActionCommentParams
		{
			internal FormViewParams(string formName)
				: base("form_name", formName) { }
		}

		internal class FileParams : ActionCommentParams
		{
			internal FileParams(string filename)
				: base("filename", filename) { }
		}

		private ICache cache;
		private IDatabase Db;
		private IErrorLookup errorLookup;
		private IXml xml;
		private IUtilities utilities;
		private IApplyItem applyItem;

		/// <summary>
		/// Last value written to created_on_tick; GetDifference keeps it strictly increasing within
		/// this instance.
		/// </summary>
		private long _lastHistoryCreatedOnTick;
		//for BeforeAction method use for holding info about itemId, HistoryTemplateId etc.
		private readonly Dictionary<string, BeforeActionHandledItem> _historyStorage;

		enum BeforeAfterActionType : byte
		{
			Before,
			After
		}

		/// <summary>
		/// Seeds the tick counter with the current UTC ticks and takes its collaborators from the
		/// call context.
		/// </summary>
		internal History(CallContext cco)
		{
			var currTime = DateTime.UtcNow;
			_lastHistoryCreatedOnTick = currTime.Ticks;
			_historyStorage =
				new System.Collections.Generic.Dictionary<string, BeforeActionHandledItem>();

			this.cache = cco.Cache;
			this.Db = cco.DB;
			this.errorLookup = cco.ErrorLookup;
			this.xml = cco.XML;
			this.utilities = cco.Utilities;
			this.applyItem = cco.ApplyItem;
		}

		void IHistory.BeforeAction(HistorableActions action, ItemTypeInfo itemType, string itemId)
		{
			BeforeAction(action, itemType, itemId);
		}

		void IHistory.BeforeAction(HistorableActions action, ItemTypeInfo itemType, string[] idlist)
		{
			BeforeAction(action, itemType, idlist);
		}

		void IHistory.AfterAction(HistorableActions action, ItemTypeInfo itemType, string[] idlist, History.ActionCommentParams actParams)
		{
			AfterAction(action, itemType, idlist, actParams);
		}

		void IHistory.AfterAction(HistorableActions action, ItemTypeInfo itemType, string itemId, History.ActionCommentParams actParams)
		{
			AfterAction(action, itemType, itemId, actParams);
		}

		internal void BeforeAction(HistorableActions action, ItemTypeInfo itemType, string itemId)
		{
			this.BeforeAction(action, itemType, new[] { itemId });
		}

		/// <summary>
		/// Returns early when the item type has no history template or there are no ids;
		/// AfterAction uses the same test, so the two calls stay paired. Each record is stored even
		/// when its template does not cover the action (empty action id), because AfterAction
		/// requires a stored entry for every id.
		/// </summary>
		internal void BeforeAction(HistorableActions action, ItemTypeInfo itemType, IList<string> idlist)
		{
			if (!ActionCouldBeRun(itemType, idlist))
			{
				return;
			}

			var beforeActionItems = PopulateBeforeActionItems(itemType, idlist);

			foreach (var keyAndInfo in beforeActionItems)
			{
				var historyTemplateId  = keyAndInfo.Key;
				var historyTemplateInfo = cache.GetHistoryTemplateInfoFromCache(historyTemplateId);
				//get action id if history template is related to action otherwise nothing
				var actionId = historyTemplateInfo.ActionIDIfRelated(action);

				var beforeActionItemsInfos = keyAndInfo.Value;
				var dictInfos = new Dictionary<String, BeforeActionHandledItem>(beforeActionItemsInfos.Count);
				var dictItemsForContainerCreation =
					new Dictionary<String, BeforeActionHandledItem>(beforeActionItemsInfos.Count);

				for (var i = 0; i <= beforeActionItemsInfos.Count - 1; i++)
				{
					var beforeActionItem = beforeActionItemsInfos[i];

					var itemId = beforeActionItem.ItemId;
					beforeActionItem.ActionId = actionId;
					beforeActionItem.HistoryTemplateId = historyTemplateId;

					dictInfos.Add(itemId, beforeActionItem);
					if (String.IsNullOrEmpty(beforeActionItem.HistoryContainerId))
					{
						dictItemsForContainerCreation.Add(itemId, beforeActionItem);
					}

					// Dictionary.Add throws if this id and action are already pending, so a second
					// BeforeAction fails when the matching AfterAction has not yet run.
					var beforeActionHandledItemId = itemId + "," + HistoryTemplateInfo.ActionName(action);
					_historyStorage.Add(beforeActionHandledItemId, beforeActionItem);
				}

				//if item(s) are covered by HistoryTemplate
				if (!String.IsNullOrEmpty(actionId))
				{
					// An item being added has no row yet, so its before snapshot is built in
					// AfterAction instead.
					if (action != HistorableActions.Add)
					{
						this.GetInfoFromDb(itemType, historyTemplateInfo, dictInfos, BeforeAfterActionType.Before);
					}

					// Only items whose join found no History_Container get one;
					// AddHistoryContainers writes the new id into the shared records that
					// AfterAction later reads.
					this.AddHistoryContainers(itemType, dictItemsForContainerCreation);
				}
			}
		}

		/// <summary>
		/// Reads each item's current state, config id, keyed name and existing container id in one
		/// query, then groups the items by history template id. The template of the item's
		/// lifecycle state is used when it is set; otherwise the item type's template is used.
		/// </summary>
		private Dictionary<string, List<BeforeActionHandledItem>> PopulateBeforeActionItems(ItemTypeInfo itemType,
			IList<string> idlist)
		{
			var innDb = this.Db.InnDatabase;
			var criteria = new ItemCriteria(this.errorLookup, "i.[ID]", idlist);
			string innDbCmdText = @"
SELECT i.current_state current_state, 
       i.config_id     config_id, 
       i.id            id, 
       i.keyed_name    item_keyed_name, 
       hc.id           hc_id 
FROM   " + itemType.TableName(innDb) +
				@" i 
       LEFT JOIN " + innDb.GetTableName("History_Container") +
				@" hc 
         ON i.config_id = hc.item_config_id 
WHERE  " + criteria.SqlClause;
			var innDbCmdParams =
				new InnovatorDBCommandParameterCollection(criteria);
			var innDataSet = innDb.ExecuteSelectCommand(innDbCmdText, innDbCmdParams);

			// Getting no rows for any of the ids is reported as item not found.
			if (innDataSet.Eof)
			{
				throw ItemNotFoundException.Create(this.errorLookup, new FailedItemDetails(itemType.Name, criteria));
			}
			var result = new Dictionary<string, List<BeforeActionHandledItem>>(innDataSet.RowsNumber);
			while (innDataSet.Eof == false)
			{
				var currentStateValue = Conversions.ToString(innDataSet["current_state", ""]);
				LCSInfo lcsInfo = null;
				if (String.IsNullOrEmpty(currentStateValue) == false)
				{
					lcsInfo = cache.GetLCSFromCache(currentStateValue);
				}
				string historyTemplateId = null;
				if (lcsInfo == null || String.IsNullOrEmpty(lcsInfo.HistoryTemplate))
				{
					//lifecycle is not defined or doesn`t require history
					historyTemplateId = itemType.HistoryTemplateID;
				}
				else
				{
					//lifecycle requires history
					historyTemplateId = lcsInfo.HistoryTemplate;
				}
				List<BeforeActionHandledItem> beforeActionHandledItems = null;
				if (result.TryGetValue(historyTemplateId, out beforeActionHandledItems) == false)
				{
					beforeActionHandledItems = new List<BeforeActionHandledItem>();
					result.Add(historyTemplateId, beforeActionHandledItems);
				}

				beforeActionHandledItems.Add(new BeforeActionHandledItem(Conversions.ToString(innDataSet["id"]),
					Conversions.ToString(innDataSet["config_id", ""]), Conversions.ToString(innDataSet["item_keyed_name", ""]),
					Conversions.ToString(innDataSet["hc_id", ""])));
				innDataSet.MoveNext();
			}
			return result;
		}

		/// <summary>
		/// Records a history entry that a request asks for explicitly. The action must be at or
		/// after AddFileToLifeCycleState in the enum; earlier actions raise ArgumentException.
		/// Enum.Parse ignores case and throws for an unknown name.
		/// </summary>
		internal void AddHistory(XmlDocument inDom, XmlDocument outDom)
		{
			var elem = xml.GetNotNullRequestItem(inDom);
			var itemTypeInfo = cache.GetItemTypeFromCache(elem);
			string itemId = xml.GetNotEmptyId(elem);

			string histActionName = XML.GetNotEmptyElementValue(elem, "action");
			var action = (HistorableActions)Conversions.ToInteger(Enum.Parse(typeof(HistorableActions), histActionName, true));
			if (action < HistorableActions.AddFileToLifeCycleState)
			{
				throw new ArgumentException("Input action=" + histActionName + " is an internal history action.");
			}
			var itemsByItemTypeInfo = new Dictionary<ItemTypeInfo, List<string>>();
			History.AddToCollection(itemsByItemTypeInfo, itemTypeInfo, itemId);

			ActionCommentParams actParams = null;
			switch (action)
			{
				case HistorableActions.FormCustomAction:
				case HistorableActions.FormView:
					// "tmp" is only a placeholder: the loop below replaces each parameter value
					// with the request element of the same name, form_name or filename.
					actParams = new FormViewParams("tmp");
					break;
				default:
					actParams = new FileParams("tmp");
					break;
			}
			string paramVal = null;
			for (int i = 0; i <= actParams.Count - 1; i++)
			{
				paramVal = XML.GetNodeElement(elem, actParams.GetName(i));
				actParams.SetValue(i, paramVal);
			}
			// Holds a single entry here, so both phases run once for the one item.
			foreach (var itemTypeAndItems in itemsByItemTypeInfo)
			{
				BeforeAction(action, itemTypeAndItems.Key, itemTypeAndItems.Value.ToArray());
				AfterAction(action, itemTypeAndItems.Key, itemTypeAndItems.Value.ToArray(), actParams);
			}

			xml.MakeResponseMessage(outDom, "ok");
		}

		/// <summary>
		/// Adds itemId to the list for its type, creating the list on first use and skipping an id
		/// already in it.
		/// </summary>
		private static void AddToCollection(Dictionary<ItemTypeInfo, List<string>> collection, ItemTypeInfo itemTypeInfo, string itemId)
		{
			List<string> itemIdList = null;
			if (!collection.TryGetValue(itemTypeInfo, out itemIdList))
			{
				itemIdList = new List<string>(100);
				collection.Add(itemTypeInfo, itemIdList);
			}
			if (itemIdList.IndexOf(itemId) == -1)
			{
				itemIdList.Add(itemId);
			}
		}

		//History_Container is used for linking one item with many history records
		//Before removing the item all history records are removed
		private void AddHistoryContainers(ItemTypeInfo itemType, Dictionary<String, BeforeActionHandledItem> items)
		{
			var doc = XML.CreateNewXMLDocument();
			// Containers are written as the History_Daemon identity, which is revoked in finally
			// only when GrantIdentity reported a grant.
			var identity = Identity.GetById(SysIdentities.History_Daemon);
			var permissionGranted = false;
			try
			{
				permissionGranted = Aras.Server.Security.Permissions.GrantIdentity(identity);

				foreach (var keyAndItem in items)
				{
					var item = keyAndItem.Value;
					var historyContainerId = this.utilities.NewId();
					item.HistoryContainerId = historyContainerId;

					var dom = XML.CreateNewXMLDocument();
					//one history container entity
					var newItem = XML.AppendNewNode(dom, "Item");
					newItem.SetAttribute("type", "History Container");
					newItem.SetAttribute("action", "add");
					newItem.SetAttribute("doGetItem", "0");
					newItem.SetAttribute("id", historyContainerId);

					XML.SetItemProperty(newItem, "item_config_id", item.ConfigId);
					//item keyedName will be used for masc 
					XML.SetItemProperty(newItem, "item_keyed_name", item.ItemKeyedName);
					XML.SetItemProperty(newItem, "itemtype_id", itemType.Id);
					// doc receives each response in turn; the first fault stops the loop with an
					// exception, and containers already added stay.
					this.applyItem.ApplyItem(dom, doc);

					if (XML.HasAnyFault(doc))
					{
						throw new InnovatorServerException(doc);
					}
				}
			}
			finally
			{
				if (permissionGranted)
				{
					Aras.Server.Security.Permissions.RevokeIdentity(identity);
				}
			}
		}

		//notice history only if assigned to particular lifecycle for beforeOrAfter-param
		private void GetInfoFromDb(ItemTypeInfo itemType, HistoryTemplateInfo historyTemplate, Dictionary<string, BeforeActionHandledItem> items, BeforeAfterActionType beforeOrAfter)
		{
			var innDb = this.Db.InnDatabase;
			PropertiesList properties = itemType.GetProperties(cache);
			var selectFieldsList = new List<string>(properties.Count);
			var propertiesToProcess = new List<PropertyInfo>(properties.Count);
			// Selects the stored (non-foreign, non-federated) properties that are tracked under a
			// template with property history, plus the four standard ones. propertiesToProcess and
			// selectFieldsList keep the same order, so column i of each row belongs to
			// Properties[i]. "id" is appended last only when missing, so it never shifts that
			// alignment.
			for (var i = 0; i <= properties.Count - 1; i++)
			{
				PropertyInfo currProp = properties[i];
				if ((currProp.Data_type != InnovatorDataType.foreign_) && (currProp.Data_type != InnovatorDataType.federated_))
				{
					if ((historyTemplate.PropertyHistory && currProp.TrackHistory) ||
						Array.IndexOf(BeforeActionHandledItem.StdPropNames, currProp.Name) > -1)
					{
						propertiesToProcess.Add(currProp);
						selectFieldsList.Add(currProp.Name);
					}
				}
			}

			if (selectFieldsList.IndexOf("id") == -1)
			{
				selectFieldsList.Add("id");
			}

			var criteria = new ItemCriteria(this.errorLookup, "[ID]", items.Keys.ToArray());

			var innDbCmdParams =
				new InnovatorDBCommandParameterCollection(criteria);
			string innDbCmdText = @"
SELECT " + String.Join(",\r\n", selectFieldsList) + @"
FROM   " + innDb.GetTableName(itemType) + @"
WHERE  " + criteria.SqlClause;
			var currentDb = this.Db.InnDatabase;
			var newDataSet = currentDb.ExecuteSelectCommand(innDbCmdText, innDbCmdParams);
			while (newDataSet.Eof == false)
			{
				// Rows are matched back to records by id; an id with no row keeps the snapshot it
				// already had.
				var item = items[Conversions.ToString(newDataSet["id"])];
				item.Properties = propertiesToProcess.ToArray();
				//fill in BeforeActionItems or AfterActionItems
				if (BeforeAfterActionType.Before == beforeOrAfter) //before
				{
					item.BeforeActionItem = newDataSet.Fields;
				}
				else //after
				{
					item.AfterActionItem = newDataSet.Fields;
				}
				newDataSet.MoveNext();
			}
		}

		private static bool ActionCouldBeRun(ItemTypeInfo itemType, ICollection<string> idlist)
		{
			return !String.IsNullOrEmpty(itemType.HistoryTemplateID) && idlist != null && idlist.Count > 0;
		}

		/// <summary>
		/// Removes each id's pending record and regroups the records by history template id. Throws
		/// ArgumentException when an id has no record; records removed before the throw stay
		/// removed.
		/// </summary>
		private Dictionary<String, Dictionary<String, BeforeActionHandledItem>> GetItemsFromStorage(HistorableActions action, string[] idlist)
		{
			var histActionName = HistoryTemplateInfo.ActionName(action);
			var result = new Dictionary<string, Dictionary<string, BeforeActionHandledItem>>(idlist.Length);
			for (var i = 0; i <= idlist.Length - 1; i++)
			{
				BeforeActionHandledItem beforeActionHandledItem = null;
				string itemIdAndHistActionName = idlist[i] + "," + histActionName;
				if (_historyStorage.TryGetValue(itemIdAndHistActionName, out beforeActionHandledItem) == false)
				{
					throw new ArgumentException("BeforeAction method was not called (but it is a must) for itemID, action: " + itemIdAndHistActionName);
				}
				_historyStorage.Remove(itemIdAndHistActionName);

				Dictionary<String, BeforeActionHandledItem> items = null;
				string histTemplateId = beforeActionHandledItem.HistoryTemplateId;
				if (result.TryGetValue(histTemplateId, out items) == false)
				{
					items = new Dictionary<string, BeforeActionHandledItem>();
					result.Add(histTemplateId, items);
				}
				items.Add(beforeActionHandledItem.ItemId, beforeActionHandledItem);
			}
			return result;
		}

		internal void AfterAction(HistorableActions action, ItemTypeInfo itemType, string itemId, History.ActionCommentParams actParams = null)
		{
			this.AfterAction(action, itemType, new[] { itemId }, actParams);
		}

		/// <summary>
		/// For each template that covers the action, rereads the rows, builds one History item per
		/// item with GetDifference and applies it as History_Daemon, throwing on the first fault.
		/// Records under templates that do not cover the action are still taken out of storage, but
		/// nothing is written for them.
		/// </summary>
		internal void AfterAction(HistorableActions action, ItemTypeInfo itemType, string[] idlist, History.ActionCommentParams actParams = null)
		{
			if (!ActionCouldBeRun(itemType, idlist))
			{
				return;
			}

			var innDb = this.Db.InnDatabase;
			var historyItemTypeInfo = cache.TryGetItemTypeFromCache(CriteriaType.Name, "History");
			var histActionName = HistoryTemplateInfo.ActionName(action);
			var identity = Identity.GetById(SysIdentities.History_Daemon);

			var itemsInStorage = this.GetItemsFromStorage(action, idlist);

			//Processing every historytemplate separately
			foreach (var templateAndItems in itemsInStorage)  //items by history template
			{
				var historyTemplateInfo = cache.GetHistoryTemplateInfoFromCache(templateAndItems.Key);
				//try find related action
				string actionId = historyTemplateInfo.ActionIDIfRelated(action);
				//if item is covered by related actions
				if (!String.IsNullOrEmpty(actionId))
				{
					this.GetInfoFromDb(itemType, historyTemplateInfo, templateAndItems.Value, BeforeAfterActionType.After);

					//go throw collection of Items
					foreach (var keyAndItem in templateAndItems.Value)
					{
						var beforeActionItemInfo = keyAndItem.Value;
						// Delete and the explicit actions (AddFileToLifeCycleState onward) compare
						// the before snapshot with itself. The comment then holds only the action
						// text, and the item_* properties take the before values.
						if ((action == HistorableActions.Delete) || (action >= HistorableActions.AddFileToLifeCycleState))
						{
							beforeActionItemInfo.AfterActionItem = beforeActionItemInfo.BeforeActionItem;
						}
						else if (action == HistorableActions.Add)
						{
							// For Add the before side is an array of nulls of the same length, so
							// every non-empty tracked value shows up as new, for example name:
							// "A1".
							beforeActionItemInfo.BeforeActionItem =
								new object[beforeActionItemInfo.AfterActionItem.Length];
						}

						//return difference in XmlDocument representation
						var newDom = XML.CreateNewXMLDocument();
						var resDoc = GetDifference(historyItemTypeInfo, histActionName, beforeActionItemInfo, actParams);
						var permissionGranted = false;
						try
						{
							permissionGranted = Aras.Server.Security.Permissions.GrantIdentity(identity);
							this.applyItem.ApplyItem(resDoc, newDom);
						}
						finally
						{
							if (permissionGranted)
							{
								Aras.Server.Security.Permissions.RevokeIdentity(identity);
							}
						}

						if (XML.HasAnyFault(newDom))
						{
							throw new InnovatorServerException(newDom);
						}

					} //foreach (history template item
				}
			}

			//This block of code must be after iteration: in method GetDifference() keyedname
			//should be compared with previous keyedname of history container
			if (action != HistorableActions.Delete && action < HistorableActions.AddFileToLifeCycleState)
			{
				//Sql request to bind history container with items in item`s schema (for masc)
				var historyContainerTable = innDb.GetTableName("History_Container");
				var itemCriteria = new ItemCriteria(this.errorLookup, "p.id", idlist);
				string sqlCmd = @"
UPDATE " + historyContainerTable + @"
SET    [item_keyed_name] = p.keyed_name 
FROM   " + innDb.GetTableName(itemType) + @" AS p 
       INNER JOIN " + historyContainerTable + @" h 
         ON p.config_id = h.item_config_id 
WHERE  " + itemCriteria.SqlClause;
				var innDbCmdParams = new InnovatorDBCommandParameterCollection(itemCriteria);
				innDb.ExecuteSQL(sqlCmd, innDbCmdParams);
			}
		}

		/// <summary>
		/// Builds the unsaved History item for one record. Its comments start with the action's
		/// comment pattern filled from actParams, followed by one line for each tracked property
		/// whose before and after strings differ.
		/// </summary>
		private XmlDocument GetDifference(ItemTypeInfo historyItemTypeInfo, string actionName, History.BeforeActionHandledItem beforeActionItemInfo, History.ActionCommentParams actParams)
		{
			var isAnyDifferenceToken = false;
			var sb = new StringBuilder(1024);
			var actionInfo = cache.GetHistoryActionInfoFromCache(beforeActionItemInfo.ActionId);

			if (actParams != null)
			{
				var actComment = actParams.ApplyToPattern(actionInfo.CommentText);
				if (String.IsNullOrEmpty(actComment) == false)
				{
					sb.Append(actComment);
					isAnyDifferenceToken = true;
				}
			}

			var newHistoryItemDoc = XML.CreateNewXMLDocument();
			this.xml.CreateNewItem(historyItemTypeInfo, newHistoryItemDoc);
			var newHistoryItemElem = newHistoryItemDoc.DocumentElement;

			XML.SetItemProperty(newHistoryItemElem, "action", actionName);
			XML.SetItemProperty(newHistoryItemElem, "source_id", beforeActionItemInfo.HistoryContainerId);
			XML.SetItemProperty(newHistoryItemElem, "sort_order", "0");
			//ensure that history items from one request will have history items with various values in created_on_tick
			var newTime = DateTime.UtcNow.Ticks;
			// Example: last 500 and now 500 gives 501, and now 650 gives 650, so two entries made
			// in the same tick still differ.
			if (_lastHistoryCreatedOnTick >= newTime)
			{
				_lastHistoryCreatedOnTick++;
			}
			else
			{
				_lastHistoryCreatedOnTick = newTime;
			}

			XML.SetItemProperty(newHistoryItemElem, "created_on_tick", _lastHistoryCreatedOnTick.ToString(CultureInfo.InvariantCulture));

			var afterActionItem = beforeActionItemInfo.AfterActionItem;
			var beforeActionItem = beforeActionItemInfo.BeforeActionItem;
			for (var i = 0; i <= beforeActionItemInfo.Properties.Length - 1; i++)
			{
				var before = beforeActionItem.GetValue(i);
				// DB nulls and empty strings both become "", so a change from null to empty is not
				// reported.
				var beforeVal = Conversions.ToString(Information.IsDBNull(before) ? null : before);

				if (String.IsNullOrEmpty(beforeVal))
				{
					beforeVal = "";
				}

				var after = afterActionItem.GetValue(i);
				var afterVal = Conversions.ToString(Information.IsDBNull(after) ? null : after);
				if (String.IsNullOrEmpty(afterVal))
				{
					afterVal = "";
				}

				var prop = beforeActionItemInfo.Properties[i];
				if (prop.TrackHistory && !String.Equals(beforeVal, afterVal, StringComparison.Ordinal))
				{
					if (isAnyDifferenceToken)
					{
						sb.AppendLine();
					}
					sb.Append(prop.Name);
					sb.Append(": ");
					// An empty old value is left out: the result is state: "Released" rather than
					// state: "Draft" > "Released".
					if (!String.IsNullOrEmpty(beforeVal))
					{
						sb.AppendFormat("\"{0}\" > ", beforeVal);
					}

					sb.AppendFormat("\"{0}\"", afterVal);
					isAnyDifferenceToken = true;
				}

				// Standard properties are copied with their after value to item_state,
				// item_major_rev, item_version or item_id, whether or not they are tracked.
				var propIndx = Array.IndexOf(BeforeActionHandledItem.StdPropNames, prop.Name);
				if (propIndx > -1)
				{
					XML.SetItemProperty(newHistoryItemElem, BeforeActionHandledItem.StdPropNamesPropNamesInHistory[propIndx], afterVal);
				}
			}

			// No comments property is set when there is neither action text nor any change.
			if (sb.Length > 0)
			{
				XML.SetItemProperty(newHistoryItemElem, "comments", sb.ToString());
			}
			return newHistoryItemDoc;
		}
	}
}
