/*
 * Turns XML item requests into server operations and runs server methods. ApplyItem reads the
 * request item's action attribute, normalizes a few spellings and parses it into ActionType.
 * Recognized actions go to collaborators reached through CCO. Any other action is treated as a
 * method name and wrapped in onBeforeMethod and onAfterMethod server events.
 * ApplyItemRelationships applies each Relationships/Item child of an item in a scratch document
 * tied to the parent through source_id, and edit, merge and skip build on it together with lock,
 * update, unlock and add. Every method run goes through ExecuteMethod, which uses two stacks on
 * the instance to decide when to skip the method permission check.
 */
namespace Aras.Server.Core
{
	using System;
	using System.Collections.Concurrent;
	using System.Collections.Generic;
	using System.Diagnostics;
	using System.Diagnostics.CodeAnalysis;
	using System.Globalization;
	using System.Linq;
	using System.Reflection;
	using System.Text;
	using System.Xml;
	using Aras.IOME;
	using Aras.Server.Core.Files;
	using Aras.Server.Core.MetaDataInfo;
	using Aras.Server.Replication;
	using Aras.Server.Security;
	using Aras.VisualBasic.CompilerServices;

	/// <summary>
	/// Implements IApplyItem by forwarding to internal members. It holds state that lives with the
	/// instance: two nesting stacks and an evaluator created lazily.
	/// </summary>
	public class ApplyItemProxy : CCProxy, IApplyItem
	{
		/// <summary>
		/// Only the count of this stack is read. ExecuteSystemEvent pushes while a system event
		/// runs, and a non-zero count makes ExecuteMethod skip the permission check for that method
		/// and any method it starts.
		/// </summary>
		private readonly Stack<int> _systemEventsStack = new Stack<int>();
		/// <summary>
		/// Holds the names of methods currently inside the evaluator. A non-zero depth lets a
		/// method named "SQL Process" skip the permission check when another evaluated method
		/// starts it.
		/// </summary>
		private readonly Stack<string> _methodExecutionStack = new Stack<string>();

		internal ApplyItemProxy(CallContext callContext) : base(callContext)
		{
			// Kept so ApplyItemRelationships and EditItem_GetIdsToProcess can reach
			// WhereClauseHelper for validating and escaping where filters.
			utilities = callContext.Utilities;
		}

		/// <summary>
		/// The explicit interface members forward to the internal methods, so callers through
		/// IApplyItem and internal callers share one path.
		/// </summary>
		void IApplyItem.ApplyItem(XmlDocument inDom, XmlDocument outDom)
		{
			ApplyItem_Internal(inDom, outDom);
		}

		void IApplyItem.ApplyMethod(XmlDocument inDom, XmlDocument outDom)
		{
			ApplyMethodInternal(inDom, outDom);
		}

		void IApplyItem.ExecuteSystemEvent(CacheMethodInfo meth, XmlDocument inDom, XmlDocument outDom, EventSpecificData eventSpecificData, object eventData)
		{
			ExecuteSystemEvent(meth, inDom, outDom, eventSpecificData, eventData);
		}
		
		#region Private

		internal void ApplyItem_Internal(XmlDocument inDom, XmlDocument outDom)
		{
			// Passes no additional add information. The ref arguments are local copies, so a
			// reassigned document inside ApplyItem does not reach this caller.
			ApplyItem(ref inDom, null, ref outDom);
		}

		/// <summary>
		/// Created on first use by CompileMethod or ExecuteMethod and then reused for the rest of
		/// the proxy's life.
		/// </summary>
		private Aras.IOME.Evaluator _iomMachine;
		private IUtilities utilities;

		/// <summary>
		/// Enum.TryParse is called without ignoreCase, so a member matches only when the action
		/// text has exactly the same case. A numeric string also parses and selects the member with
		/// that value, or a value with no case, which does nothing.
		/// </summary>
		private enum ActionType
		{
			ActivateActivity,
			AddItem,
			add,
			CancelWorkflow,
			edit,
			merge,
			update,
			VaultServerEvent,
			replicate,
			version,
			purge,
			delete,
			get,
			GetItemConfig,
			GetItemRepeatConfig,
			getRelatedItem,
			/// <summary>
			/// The verbatim name lets the keyword serve as a member, so the action text "lock"
			/// parses to it.
			/// </summary>
			@lock,
			unlock,
			recache,
			create,
			skip,
			copy,
			copyAsIs,
			copyAsNew,
			getAffectedItems,
			getItemAllVersions,
			getItemLastVersion,
			getItemWhereUsed,
			getHistoryItems,
			getItemNextStates,
			getItemRelationships,
			promoteItem,
			resetLifecycle,
			setDefaultLifecycle,
			resetItemAccess,
			resetAllItemsAccess,
			exportItemType,
			getPermissions,
			New_Workflow_Map,
			instantiateWorkflow,
			startWorkflow,
			closeWorkflow,
			BuildProcessReport,
			EvaluateActivity,
			ValidateWorkflowMap,
			ApplyUpdate,
			GetMappedPath,
			EmailItem,
			AddHistory,
			GetUpdateInfo,
			GetInheritedServerEvents
		}

		/// <summary>
		/// The comparisons are case-sensitive. PostponeUniqueConstraintModification is true only
		/// for a "Property" relationship under an "ItemType" source, for example a Property row
		/// added beneath an ItemType.
		/// </summary>
		private static UpdateItemInstructions GetUpdateItemInstructions(string relationshipType, string sourceTypeName)
		{
			var result = new UpdateItemInstructions
			{
				PostponeUniqueConstraintModification = (Operators.CompareString(relationshipType, "Property", false) == 0) &&
						(Operators.CompareString(sourceTypeName, "ItemType", false) == 0)
			};
			return result;
		}

		/// <summary>
		/// Wraps the same update rules so the edit path postpones unique-constraint changes in
		/// exactly the same cases as the update path.
		/// </summary>
		private static EditItemInstructions GetEditItemInstructions(string relationshipType, string sourceTypeName)
		{
			return new EditItemInstructions(GetUpdateItemInstructions(relationshipType, sourceTypeName));
		}

		/// <summary>
		/// These are the only actions accepted for relationship rows. Any other text, such as
		/// "version", fails TryParse and is reported as unsupported.
		/// </summary>
		private enum RelActionType
		{
			add,
			delete,
			purge,
			update,
			create,
			edit,
			merge,
			get,
			skip,
			/// <summary>
			/// Relationship is excluded from processing.
			/// </summary>
			exclude
		}

		/// <summary>
		/// Applies each relationship child of itemNode in order and writes each result into outDom.
		/// Processing stops at the first fault. A unique-constraint rebuild that any update or edit
		/// asked for runs once, after all rows succeed.
		/// </summary>
		internal void ApplyItemRelationships(
			XmlElement itemNode,
			XmlDocument outDom)
		{
			// Starts from an empty response, so one that returns early with no relationships
			// leaves outDom empty rather than holding stale content.
			if (outDom != null)
				outDom.RemoveAll();

			// The XPath is relative, so only Item elements directly under this item's
			// Relationships element are selected.
			var relationshipNodeList = itemNode.SelectNodes("Relationships/Item");
			if (relationshipNodeList.Count == 0)
			{
				return;
			}

			var sourceType = CCO.Cache.GetItemTypeFromCache(itemNode);

			string myid = itemNode.GetAttribute("id");
			string oldId = itemNode.GetAttribute("oldId");

			bool needRebuildUniqueConstraint = false;

			XmlElement workNode = null;
			// One scratch document is reused. Clearing it and importing a deep copy each pass
			// isolates every row, so changes made while processing a row do not touch the
			// request's own nodes.
			XmlDocument myxDoc = XML.CreateNewXMLDocument();
			foreach (XmlElement xel in relationshipNodeList)
			{
				workNode = xel;
				myxDoc.RemoveAll();
				myxDoc.AppendChild(myxDoc.ImportNode(workNode, true));
				workNode = myxDoc.DocumentElement;

				// Ties the row to the parent id now being processed, whatever source_id the
				// request carried.
				XML.SetItemProperty(workNode, "source_id", myid);

				if (workNode.HasAttribute("where"))
				{
					string whereFilter = workNode.GetAttribute("where");
					if (!String.IsNullOrEmpty(whereFilter))
					{
						// When the parent was renamed, quoted references to the old id are
						// rewritten. With oldId X1 and id Y2, "source_id='X1'" becomes
						// "source_id='Y2'". The escaped filter is then wrapped, for example
						// "source_id='Y2' AND (...)", with any quote in the id doubled.
						if (!String.IsNullOrEmpty(oldId))
						{
							whereFilter = whereFilter
								.Replace("'" + oldId + "'", "'" + myid + "'");
						}
						whereFilter = "source_id='" + myid.Replace("'", "''") + "' AND (" + utilities.WhereClauseHelper.ValidateAndEscapeWhereClause(whereFilter) + ")";
						workNode.SetAttribute("where", whereFilter);
					}
				}

				string action = workNode.GetAttribute("action");

				// A row with no action defaults to skip. The default is written back so the
				// operation that receives the row sees it.
				if (String.IsNullOrEmpty(action))
				{
					action = "skip";
					workNode.SetAttribute("action", action);
				}

				// The relationship's item type is resolved here, but only the update and edit
				// branches use its name.
				ItemTypeInfo relationType = CCO.Cache.GetItemTypeFromCache(workNode);

				RelActionType theRelActionType = RelActionType.add;
				if (Enum.TryParse<RelActionType>(action, out theRelActionType))
				{
					switch (theRelActionType)
					{
						case RelActionType.add:
							CCO.AddItem.AddItemEx(myxDoc, outDom, sourceType.Name);
							break;
						case RelActionType.delete:
							CCO.DeleteItem.DeleteItemInternal(myxDoc, outDom);
							break;
						case RelActionType.purge:
							CCO.DeleteItem.PurgeItem(myxDoc, outDom, false);
							break;
						case RelActionType.update:
							UpdateItemInstructions uii = GetUpdateItemInstructions(relationType.Name, sourceType.Name);
							CCO.UpdateItem.UpdateItem(myxDoc, uii, outDom);
							// The flag is OR-ed across rows, so a single request to rebuild is
							// enough. The rebuild itself waits until after the loop.
							if (!needRebuildUniqueConstraint) needRebuildUniqueConstraint = uii.RebuildUniqueConstraint;
							break;
						case RelActionType.create:
							CCO.ItemMethods.CreateItem(ref myxDoc, ref outDom);
							break;
						case RelActionType.edit:
							EditItemInstructions eii = GetEditItemInstructions(relationType.Name, sourceType.Name);
							EditItem(myxDoc, eii, outDom);
							if (!needRebuildUniqueConstraint) needRebuildUniqueConstraint = eii.UpdateInstructions.RebuildUniqueConstraint;
							break;
						case RelActionType.merge:
							MergeItem(myxDoc, ref outDom);
							break;
						case RelActionType.get:
						// On a relationship row, get is processed exactly like skip, which applies
						// that row's own relationships.
						case RelActionType.skip:
							SkipItem(myxDoc, outDom);
							break;
						case RelActionType.exclude:
							break;
						default:
							break;
					}
				}
				else
				{
					// An unparsable action places a fault in outDom. The fault check below then
					// ends the loop.
					var excMessage = CCO.ErrorLookup.Lookup("ApplyItemRelationships_ActionNotSupported", action);
					XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, excMessage);
				}

				// Returns on the first fault, so later rows are not processed and no constraint
				// rebuild happens. outDom keeps the fault.
				if (XML.HasAnyFault(outDom))
				{
					return;
				}
			} //foreach

			if (needRebuildUniqueConstraint)
			{
				// The parent id is looked up as an item type id. This matches the one case where
				// postponement is requested: a Property under an ItemType whose id is the parent
				// id.
				DB.RebuildUniqueConstraintOnTable(InnDatabase, CCO.Cache.GetItemTypeFromCache(CriteriaType.ById, myid));
			}
		}

		/// <summary>
		/// Central dispatcher for one request item. The action is normalized and parsed; a
		/// recognized action runs its handler and returns. Anything else is looked up as a method
		/// name: server events registered under that name on the item type, or else a Method item
		/// of that name, run between onBeforeMethod and onAfterMethod events.
		/// </summary>
		[SuppressMessage("Microsoft.Maintainability", "CA1505:AvoidUnmaintainableCode")]
		internal void ApplyItem(
			ref XmlDocument inDom,
			AddItemProxy.AddItemImplementationAdditionalInfo additionalItemInfo,
			ref XmlDocument outDom
			)
		{
			// Used only in the doGet branch, to hold the fetched item that is passed to the
			// method.
			XmlDocument method_outDom = null;

			XmlElement itemNode = CCO.XML.GetNotNullRequestItem(inDom);
			string action = itemNode.GetAttribute("action");

			// The alternate spellings are mapped because TryParse is case-sensitive and an enum
			// name cannot contain spaces. For example, "New Workflow Map" becomes
			// New_Workflow_Map.
			if (string.IsNullOrEmpty(action))
			{
				action = "skip";
			}
			else if ( Operators.CompareString(action, "GetItemAllVersions", false) == 0 ) {
				action = "getItemAllVersions";
			} else if ( Operators.CompareString(action, "GetItemLastVersion", false) == 0 ) {
				action = "getItemLastVersion";
			} else if ( Operators.CompareString(action, "PromoteItem", false) == 0 ) {
				action = "promoteItem";
			} else if ( Operators.CompareString(action, "New Workflow Map", false) == 0 ) {
				action = "New_Workflow_Map";
			}


			ActionType theAction;
			// A failed parse falls through to the method-like handling after the switch.
			if(Enum.TryParse<ActionType>(action, out theAction))
			{
				switch (theAction)
				{
					case ActionType.ActivateActivity:
						CCO.Workflow.ActivateActivity(inDom);
						break;
					// Both spellings run the same add handler.
					case ActionType.AddItem:
					case ActionType.add:
						CCO.AddItem.AddItem(inDom, additionalItemInfo, outDom);
						break;
					case ActionType.CancelWorkflow:
						CCO.Workflow.CancelWorkflowInternal(inDom, outDom);
						break;
					case ActionType.edit:
						EditItem(inDom, outDom);
						break;
					case ActionType.merge:
						MergeItem(inDom, additionalItemInfo, ref outDom);
						break;
					case ActionType.update:
						CCO.UpdateItem.UpdateItem(inDom, outDom);
						break;
					// Runs every method registered for the named event on the request's item type.
					// Each method gets its own deep clone of the request, so one method's changes
					// do not reach the next. Its output goes to a scratch document that is not
					// returned. A failing method does not stop the rest, and the response is set
					// to "ok" once the loop ends.
					case ActionType.VaultServerEvent:
						var eventName = itemNode.GetAttribute("event");
						ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.ByName, itemNode.GetAttribute("type"));
						var method = CCO.Cache.GetEventFromCache(itemType.Id, eventName);
						for (int i = 0; i <= method.Count - 1; i++)
						{
							var methodId = method[i].RelatedId;
							var method_inDom = XML.CreateNewXMLDocument();
							try
							{
								var dom = (XmlDocument)inDom.CloneNode(true);
								ExecuteMethodById(methodId, dom, method_inDom);
							}
							catch (Exception)
							{
							}
						}
						CCO.XML.MakeResponseMessage(outDom, "ok");
						break;
					case ActionType.replicate:
						// Replication is handed the whole request. This branch does not write
						// outDom.
						RequestProcessor processor = new RequestProcessor(CCO);
						processor.Process(inDom);
						break;
					case ActionType.version:
						CCO.VersionItem.VersionItem(inDom, outDom);
						break;
					case ActionType.purge:
						CCO.DeleteItem.PurgeItem(inDom, outDom, false);
						break;
					case ActionType.delete:
						CCO.DeleteItem.DeleteItemInternal(inDom, outDom);
						break;
					case ActionType.get:
						GetItemInternal(inDom, outDom);
						break;
					case ActionType.GetItemConfig:
						CCO.GetItem.GetItemConfig(inDom, outDom);
						break;
					case ActionType.GetItemRepeatConfig:
						CCO.GetItem.GetItemRepeatConfig(inDom, outDom);
						break;
					case ActionType.getRelatedItem:
						CCO.GetItem.GetRelatedItemInternal(inDom, outDom);
						break;
					case ActionType.@lock:
						CCO.LockUnlock.LockItem(
							CCO.DB.InnDatabase, 
							CCO.XML, 
							CCO.Cache, 
							CCO.Variables, 
							CCO.ErrorLookup, 
							CCO.ServerEvents, 
							CCO.GetItem, 
							CCO.AddItem, 
							CCO.Permissions, 
							inDom, 
							outDom);
						break;
					case ActionType.unlock:
						CCO.LockUnlock.UnlockItem(CCO.DB.InnDatabase, CCO.XML, CCO.Cache, CCO.Variables, CCO.ErrorLookup, CCO.ServerEvents, CCO.GetItem, CCO.DeleteItem, inDom, outDom);
						break;
					// recache is served by the same path as get.
					case ActionType.recache:
						GetItemInternal(inDom, outDom);
						break;
					case ActionType.create:
						CCO.ItemMethods.CreateItem(ref inDom, additionalItemInfo, ref outDom);
						break;
					case ActionType.skip:
						SkipItem(inDom, outDom);
						break;
					case ActionType.copy:
						CCO.ExportImport.CopyItemInternal(inDom, outDom);
						break;
					case ActionType.copyAsIs:
					case ActionType.copyAsNew:
						CCO.ExportImport.CopyItem2Internal(inDom, outDom);
						break;
					case ActionType.getAffectedItems:
						CCO.ItemMethods.GetAffectedItems(inDom, outDom);
						break;
					case ActionType.getItemAllVersions:
						CCO.GetItem.GetItemAllVersionsInternal(inDom, outDom);
						break;
					case ActionType.getItemLastVersion:
						CCO.GetItem.GetItemLastVersionInternal(inDom, outDom);
						break;
					case ActionType.getItemWhereUsed:
						CCO.WhereUsed.GetItemWhereUsed(CCO.DB.InnDatabase, inDom, outDom);
						break;
					case ActionType.getHistoryItems:
						GetItemProxy.GetHistoryItems_Implementation();
						break;
					case ActionType.getItemNextStates:
						CCO.LifeCycle.GetItemNextStates(inDom, outDom);
						break;
					case ActionType.getItemRelationships:
						CCO.GetItem.GetItemRelationshipsInternal(inDom, outDom);
						break;
					case ActionType.promoteItem:
						CCO.LifeCycle.PromoteItem(inDom, outDom);
						break;
					case ActionType.resetLifecycle:
						CCO.LifeCycle.ResetLifecycleInternal(inDom, outDom);
						break;
					case ActionType.setDefaultLifecycle:
						CCO.LifeCycle.SetDefaultLifecycleInternal(inDom, outDom);
						break;
					case ActionType.resetItemAccess:
						CCO.Permissions.ResetItemAccessInternal(inDom, outDom);
						break;
					case ActionType.resetAllItemsAccess:
						CCO.Permissions.ResetAllItemsAccessInternal(inDom, outDom);
						break;
					case ActionType.exportItemType:
						CCO.ExportImport.ExportItemType(inDom, outDom);
						break;
					case ActionType.getPermissions:
						// Answers with the text "1" when the caller has the permissions checked,
						// otherwise "0".
						CCO.XML.MakeResponseMessage(outDom, CCO.Permissions.HasPermissionsForClientInternal(inDom) ? "1" : "0");
						break;
					case ActionType.New_Workflow_Map:
						CCO.Workflow.NewWorkflowMap(outDom);
						break;
					case ActionType.instantiateWorkflow:
						CCO.Workflow.InstantiateWorkflowInternal(inDom, outDom);
						break;
					case ActionType.startWorkflow:
						CCO.Workflow.StartWorkflowInternal(inDom, outDom);
						break;
					case ActionType.closeWorkflow:
						CCO.Workflow.CloseWorkflowInternal(inDom, outDom);
						break;
					case ActionType.BuildProcessReport:
						CCO.Workflow.BuildProcessReport(inDom, outDom);
						break;
					case ActionType.EvaluateActivity:
						CCO.Workflow.EvaluateActivityInternal(inDom, outDom);
						break;
					case ActionType.ValidateWorkflowMap:
						CCO.Workflow.ValidateWorkflowMapInternal(inDom, outDom);
						break;
					case ActionType.ApplyUpdate:
						CCO.Utilities.ApplyUpdate(inDom, outDom);
						break;
					case ActionType.GetMappedPath:
						CCO.Utilities.GetMappedPath(inDom, outDom);
						break;
					case ActionType.EmailItem:
						CCO.Email.SendEmailExternalImplementation(inDom, outDom);
						break;
					case ActionType.AddHistory:
						CCO.History.AddHistory(inDom, outDom);
						break;
					case ActionType.GetUpdateInfo:
						// Passes an XPath to the Result element under a SOAP Envelope and Body. It
						// matches by local name and accepts either the SOAP envelope namespace or
						// none, so a prefixed envelope and an unqualified one both work.
						VersionConfig.IncludeUpdateMessageToDom(outDom, string.Format(CultureInfo.InvariantCulture, "{0}/Result", "/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]"));
						break;
					case ActionType.GetInheritedServerEvents:
						CCO.ServerEvents.GetInheritedServerEvents(itemNode, outDom);
						break;
				}

				// Returns for every parsed action, including numeric values that match no case.
				return;
			}

			#region Execute "MethodLike" actions


			// From here the action is a method or event name, so the item type must resolve from
			// the request item.
			ItemTypeInfo itemType1 = CCO.Cache.GetItemTypeFromCache(itemNode);

			// The event handlers receive documents keyed in a dictionary: onBeforeMethod sees the
			// request, and onAfterMethod, below, sees the response.
			var @params = new Dictionary<XmlDocument, object>();
			@params.Add(inDom, null);
			CCO.ServerEvents.Execute(itemType1, "onBeforeMethod", EventSpecificData.None, @params, true);


			method_outDom = CreateXMLDocument();

			// Server events registered under the action's name take precedence. A Method item of
			// that name runs only when there are none. Each branch first resets outDom to <empty
			// />.
			if (CCO.Cache.GetEventFromCache(itemType1.Id, action).Count > 0)
			{
				outDom.LoadXml("<empty />");
				CCO.ServerEvents.Execute(outDom, itemType1, action, EventSpecificData.None, @params, true, MetaDataInfo.ServerEventVersion.All);
			}
			else
			{
				outDom.LoadXml("<empty />");

				// With preMethodAction "doGet", the item is fetched first and the fetch result,
				// not the request, becomes the method's input.
				string preMethodAction = itemNode.GetAttribute("preMethodAction");
				if (string.Equals(preMethodAction, "doGet", StringComparison.Ordinal))
				{
					GetItemInternal(inDom, method_outDom);
					if (XML.HasAnyFault(method_outDom))
					{
						XML.CopyXmlDocument(outDom, method_outDom);
						// A fault copied with code zero is given the general server fault code, so
						// callers that test for a non-zero fault still see the failure.
						if (XML.HasZeroFault(outDom))
						{
							XML.SetFaultCode(outDom, FaultCodes.Aras_GeneralServerFault);
						}
						return;
					}
					// This overload throws when no method has that name. A false return means the
					// method reported a non-zero fault, and onAfterMethod is then skipped.
					if (!ExecuteMethodByNameInternal(method_outDom, outDom, action)) return;
				}
				else
				{
					if (!ExecuteMethodByNameInternal(inDom, outDom, action)) return;
				}
			}

			// A fresh dictionary keyed by the response, so onAfterMethod sees the method's output
			// and not the original request.
			@params = new Dictionary<XmlDocument, object>();
			@params.Add(outDom, null);
			CCO.ServerEvents.Execute(itemType1, "onAfterMethod", EventSpecificData.None, @params, true);

			#endregion
		}

		/// <summary>
		/// Returns true for exactly nine action names, compared ordinally. For example, "delete" is
		/// reserved, while "Delete" or "lock" are not and may be run as method names.
		/// </summary>
		private static bool IsSystemReservedAction(string action)
		{
			bool status = false;
			if (String.Equals(action, "add", StringComparison.Ordinal))
			{
				status = true;
			}
			else if (String.Equals(action, "update", StringComparison.Ordinal))
			{
				status = true;
			}
			else if (String.Equals(action, "version", StringComparison.Ordinal))
			{
				status = true;
			}
			else if (String.Equals(action, "delete", StringComparison.Ordinal))
			{
				status = true;
			}
			else if (String.Equals(action, "get", StringComparison.Ordinal))
			{
				status = true;
			}
			else if (String.Equals(action, "create", StringComparison.Ordinal))
			{
				status = true;
			}
			else if (String.Equals(action, "purge", StringComparison.Ordinal))
			{
				status = true;
			}
			else if (String.Equals(action, "edit", StringComparison.Ordinal))
			{
				status = true;
			}
			else if (String.Equals(action, "merge", StringComparison.Ordinal))
			{
				status = true;
			}
			return status;
		}

		/// <summary>
		/// Runs a method named by the request's action. An empty action or a reserved one writes a
		/// fault into outDom without running anything. A missing method throws
		/// ItemNotFoundException from the three-argument overload. A method fault is rethrown as
		/// InnovatorServerException carrying outDom.
		/// </summary>
		internal void ApplyMethodInternal(XmlDocument inDom, XmlDocument outDom)
		{
			var itemNode = CCO.XML.GetNotNullRequestItem(inDom);
			var action = itemNode.GetAttribute("action");
			if (string.IsNullOrEmpty(action))
			{
				XML.SetErrorMessage(
					outDom,
					FaultCodes.Aras_GeneralServerFault,
					CCO.ErrorLookup.Lookup("ApplyMethod_actionNotFound"),
					"GetAttribute of action returned an empty string");
			}
			else if (IsSystemReservedAction(action))
			{
				XML.SetErrorMessage(
					outDom,
					FaultCodes.Aras_GeneralServerFault,
					CCO.ErrorLookup.Lookup("ApplyMethod_actionNameReserved"));
			}
			else if (!ExecuteMethodByNameInternal(inDom, outDom, action))
			{
				throw new InnovatorServerException(outDom);
			}
		}

		/// <summary>
		/// When no method has this name, mustBeCalled decides the outcome: true writes a not-found
		/// fault and returns false, false returns true without running anything. mustBeCalled is
		/// passed by ref but this method does not assign it.
		/// </summary>
		internal bool ExecuteMethodByNameInternal(XmlDocument inDom, XmlDocument outDom, string methodName, ref bool mustBeCalled)
		{
			var methodRelatedId = CCO.Cache.GetMethodIdByNameFromCache(methodName);
			if (string.IsNullOrEmpty(methodRelatedId))
			{
				if (mustBeCalled)
				{
					var msg = CCO.ErrorLookup.Lookup("ExecuteMethodByName_methodNotFound", methodName);
					XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, msg);
					return false;
				}
				return true;
			}

			ExecuteMethodById(methodRelatedId, inDom, outDom);
			// Success means there is no non-zero fault, so a response whose fault code is zero
			// still counts as success.
			return !XML.HasNonZeroFault(outDom);
		}



		/// <summary>
		/// Unlike the overload above, a missing method is always an error here, raised as an
		/// exception rather than written into outDom.
		/// </summary>
		internal bool ExecuteMethodByNameInternal(XmlDocument inDom, XmlDocument outDom, string methodName)
		{
			var methodRelatedId = CCO.Cache.GetMethodIdByNameFromCache(methodName);
			if (string.IsNullOrEmpty(methodRelatedId))
			{
				throw ItemNotFoundException.Create(CCO.ErrorLookup, new FailedItemDetails("Method", CriteriaType.ByName, methodName));
			}

			ExecuteMethodById(methodRelatedId, inDom, outDom);
			return !XML.HasNonZeroFault(outDom);
		}

		internal void ExecuteMethodById(string methodId, XmlDocument inDom, XmlDocument outDom)
		{
			ExecuteMethodById(methodId, inDom, outDom, EventSpecificData.None, null);
		}

		/// <summary>
		/// outDom is reset before the lookup, so earlier content is lost even when the lookup or
		/// the method throws.
		/// </summary>
		internal void ExecuteMethodById(string methodId, XmlDocument inDom, XmlDocument outDom, EventSpecificData eventSpecificData, object eventData)
		{
			outDom.LoadXml("<empty />");
			var method = CCO.Cache.GetMethodInfoFromCache(methodId);
			ExecuteMethod(method, inDom, outDom, eventSpecificData, eventData);
		}

		/// <summary>
		/// Creates a new instance of the internal class named by a method's code, passing CCO to
		/// its constructor. Listed names map to fixed classes, and some names differ from their
		/// class, for example FECopyFileToContainer and FileExchangeCopyFileToContainer. Any other
		/// name is resolved by reflection.
		/// </summary>
		private IInternalMethod GetIMainInDomOutDom(string className)
		{
			ClassNameType theClassName;
			if(Enum.TryParse<ClassNameType>(className, out theClassName))
			{
				switch (theClassName)
				{
					case ClassNameType.AddAliasIdentity:
						return new AddAliasIdentity(CCO);

					case ClassNameType.AddToDesktop:
						return new AddToDesktop(CCO);

					case ClassNameType.BeforeDeleteUser:
						return new BeforeDeleteUser(CCO);

					case ClassNameType.ConfirmUserPassword:
						return new ConfirmUserPassword(CCO);

					case ClassNameType.CreateFormForItemType:
						return new CreateFormForItemType(CCO);

					case ClassNameType.DisableSecureMessage:
						return new DisableSecureMessage(CCO);

					case ClassNameType.UpdateFlaggedByIds:
						return new UpdateFlaggedByIds(CCO);

					case ClassNameType.FilterPrivatePermission:
						return new FilterPrivatePermission(CCO);

					case ClassNameType.GetItemsForAggregation:
						return new GetItemsForAggregation(CCO);

					case ClassNameType.IsSSVCEnabledForItem:
						return new IsSSVCEnabledForItem(CCO);

					case ClassNameType.GetMessagesForItems:
						return new GetMessagesForItems(CCO);

					case ClassNameType.GetFilesForViewing:
						return new GetFilesForViewing(CCO);

					case ClassNameType.GetForumsForUser:
						return new GetForumsForUser(CCO);

					case ClassNameType.ResetSpecialLicenseCache:
						return new ResetSpecialLicenseCache(CCO);

					case ClassNameType.itemtype_onafter_polymorphic:
						return new ItemTypeOnAfterPolymorphic(CCO);

					case ClassNameType.itemtype_onafterdelete_polymorphic:
						return new ItemTypeOnAfterDeletePolymorphic(CCO);

					case ClassNameType.itemtype_onbeforeadd_polymorphic:
						return new ItemTypeOnBeforeAddPolymorphic(CCO);

					case ClassNameType.itemtype_onbeforeupdate_polymorphic:
						return new ItemTypeOnBeforeUpdatePolymorphic(CCO);

					case ClassNameType.itemtype_onbeforedelete_polymorphic:
						return new ItemTypeOnBeforeDeletePolymorphic(CCO);

					case ClassNameType.polymorphic_item_onBeforeAdd:
						return new PolymorphicItemOnBeforeAdd(CCO);

					case ClassNameType.polymorphic_item_onBeforeCopy:
						return new PolymorphicItemOnBeforeCopy(CCO);

					case ClassNameType.polymorphic_item_onBeforeDelete:
						return new PolymorphicItemOnBeforeDelete(CCO);

					case ClassNameType.polymorphic_item_onBeforeLock:
						return new PolymorphicItemOnBeforeLock(CCO);

					case ClassNameType.polymorphic_item_onBeforeUnlock:
						return new PolymorphicItemOnBeforeUnlock(CCO);

					case ClassNameType.polymorphic_item_onBeforeVersion:
						return new PolymorphicItemOnBeforeVersion(CCO);

					case ClassNameType.polymorphic_item_onBeforeUpdate:
						return new PolymorphicItemOnBeforeUpdate(CCO);

					case ClassNameType.RunReport:
						return new RunReport(CCO);

					case ClassNameType.CreateReplicationTxn:
						return new CreateReplicationTxn(CCO);

					case ClassNameType.CreateConversionTask:
						return new CreateConversionTask(CCO);

					case ClassNameType.InvokeStandardConverter:
						return new InvokeStandardConverter(CCO);

					case ClassNameType.GetUsersByIdentityIds:
						return new GetUsersByIdentityIds(CCO);

					case ClassNameType.FeatureLicenseBeforeGet:
						return new FeatureLicenseBeforeGet(CCO);

					case ClassNameType.FeatureLicenseAfterGet:
						return new FeatureLicenseAfterGet(CCO);

					case ClassNameType.IsFeatureTreeExpired:
						return new IsFeatureTreeExpired(CCO);

					case ClassNameType.VaultServerCheckFilesPermissions:
						return new VaultServerCheckFilesPermissions(CCO);

					case ClassNameType.GetArasMainWindowInfo:
						return new GetArasMainWindowInfo(CCO);

					case ClassNameType.FileOnAfterAdd:
						return new FileOnAfterAdd(CCO);

					case ClassNameType.FileOnBeforeDelete:
						return new FileOnBeforeDelete(CCO);

					case ClassNameType.FileOnAfterCopy:
						return new FileOnAfterCopy(CCO);

					case ClassNameType.FileOnGet:
						return new FileOnGet(CCO);

					case ClassNameType.FileOnBeforeGet:
						return new FileOnBeforeGet(CCO);

					case ClassNameType.FileDownloadHistoryHandler:
						return new FileDownloadHistoryHandler(CCO);

					case ClassNameType.FECopyFileToContainer:
						return new FileExchangeCopyFileToContainer(CCO);

					case ClassNameType.PropertyOnAfterAdd:
						return new PropertyOnAfterAdd(CCO);

					case ClassNameType.PropertyOnAfterDelete:
						return new PropertyOnAfterDelete(CCO);

					case ClassNameType.PropertyOnBeforeDelete:
						return new PropertyOnBeforeDelete(CCO);

					case ClassNameType.PropertyOnBeforeAddAndUpdate:
						return new PropertyOnBeforeAddAndUpdate(CCO);

					case ClassNameType.PropertyOnAfterUpdate:
						return new PropertyOnAfterUpdate(CCO);

					case ClassNameType.RemoveITFromFileContainerItems:
						return new RemoveItemTypeFromFileContainerItems(CCO);

					case ClassNameType.FCIOnBeforeAdd:
						return new FileContainerItemsOnBeforeAdd(CCO);

					case ClassNameType.FCIOnAfterAdd:
						return new FileContainerItemsOnAfterAdd(CCO);

					case ClassNameType.FCIOnBeforeDelete:
						return new FileContainerItemsOnBeforeDelete(CCO);

					case ClassNameType.FCIOnAfterCopy:
						return new FileContainerItemsOnAfterCopy(CCO);

					case ClassNameType.FCIOnAfterUpdate:
						return new FileContainerItemsOnAfterUpdate(CCO);

					case ClassNameType.replaceFile:
						return new Files.ReplaceFile(CCO);

					case ClassNameType.FCIOnBeforeUpdate:
						return new FileContainerItemsOnBeforeUpdate(CCO);

					case ClassNameType.SecureMessageMarkupOnBeforeGet:
						return new SecureMessageMarkupOnBeforeGet(CCO);

					case ClassNameType.SecureMessageOnBeforeGet:
						return new SecureMessageOnBeforeGet(CCO);

					case ClassNameType.GetTooltipFromTooltipTemplate:
						return new GetTooltipFromTooltipTemplate(CCO);

					case ClassNameType.MorphaeOnBeforeAddAndUpdate:
						return new MorphaeOnBeforeAddAndUpdate(CCO);
				}
			}

			//otherwise, try to execute the method by direct reflection
			var myNamespace = GetType().Namespace;
			// Reflection first looks for the class in this namespace in the executing assembly,
			// then for the same full name in a second assembly named in the code.
			var myAssembly = Assembly.GetExecutingAssembly();
			var fullClassName = myNamespace + "." + className;
			// When neither lookup finds the type, t is null and Activator.CreateInstance throws
			// ArgumentNullException.
			Type t = myAssembly.GetType(fullClassName) ?? Type.GetType(fullClassName + ", Aras.Server.VB");
			var args = new Object[1];
			args[0] = CCO;
			// The type needs a constructor that takes CCO as its single argument. A type that does
			// not implement IInternalMethod fails the cast with InvalidCastException.
			var o = Activator.CreateInstance(t, args);
			return (IInternalMethod)o;
		}


		/// <summary>
		/// Member names are the exact, case-sensitive method-code strings that select a class in
		/// GetIMainInDomOutDom.
		/// </summary>
		private enum ClassNameType
		{
			AddAliasIdentity,
			AddToDesktop,
			BeforeDeleteUser,
			ConfirmUserPassword,
			CreateFormForItemType,
			DisableSecureMessage,
			UpdateFlaggedByIds,
			FilterPrivatePermission,
			GetItemsForAggregation,
			IsSSVCEnabledForItem,
			GetMessagesForItems,
			GetFilesForViewing,
			GetForumsForUser,
			ResetSpecialLicenseCache,
			itemtype_onafter_polymorphic,
			itemtype_onafterdelete_polymorphic,
			itemtype_onbeforeadd_polymorphic,
			itemtype_onbeforeupdate_polymorphic,
			itemtype_onbeforedelete_polymorphic,
			polymorphic_item_onBeforeAdd,
			polymorphic_item_onBeforeCopy,
			polymorphic_item_onBeforeDelete,
			polymorphic_item_onBeforeLock,
			polymorphic_item_onBeforeUnlock,
			polymorphic_item_onBeforeVersion,
			polymorphic_item_onBeforeUpdate,
			RunReport,
			CreateReplicationTxn,
			CreateConversionTask,
			InvokeStandardConverter,
			GetUsersByIdentityIds,
			FeatureLicenseBeforeGet,
			FeatureLicenseAfterGet,
			IsFeatureTreeExpired,
			VaultServerCheckFilesPermissions,
			GetArasMainWindowInfo,
			FileOnAfterAdd,
			FileOnBeforeDelete,
			FileOnAfterCopy,
			FileOnGet,
			FileOnBeforeGet,
			FileDownloadHistoryHandler,
			FECopyFileToContainer,
			PropertyOnAfterAdd,
			PropertyOnAfterDelete,
			PropertyOnBeforeDelete,
			PropertyOnBeforeAddAndUpdate,
			PropertyOnAfterUpdate,
			RemoveITFromFileContainerItems,
			FCIOnBeforeAdd,
			FCIOnAfterAdd,
			FCIOnBeforeDelete,
			FCIOnAfterCopy,
			FCIOnAfterUpdate,
			replaceFile,
			FCIOnBeforeUpdate,
			SecureMessageMarkupOnBeforeGet,
			SecureMessageOnBeforeGet,
			GetTooltipFromTooltipTemplate,
			MorphaeOnBeforeAddAndUpdate,
		}

		/// <summary>
		/// Checks every Method item in the request and adds one status element per item under the
		/// response's Result element. A request with no Method items has its response replaced by
		/// an error message.
		/// </summary>
		internal void CompileMethod(XmlDocument inDom, XmlDocument outDom)
		{
			MakeResponseMessage(outDom, "");
			if (_iomMachine == null) _iomMachine = new Evaluator(CCO);

			var dom = outDom;
			var response = dom.SelectSingleNode("//Result");
			var count = 0;
			foreach (XmlElement item in inDom.SelectNodes("//Item[@type='Method']"))
			{
				count++;
				var status = response.AppendChild(dom.CreateElement("status"));
				var id = item.GetAttribute("id");
				// The method description is built from the request item itself rather than read
				// from the cache. It is null when the item does not specify enough to describe a
				// method.
				var meth = Cache.MethodInfoAsIfFromCache(item);

				if (string.IsNullOrEmpty(id))
				{
					status.InnerText = "ERROR: method id was not provided.";
				}
				else if (meth == null)
				{
					status.InnerText = "ERROR: method not fully specified.";
				}
				else
				{
					var methodType = meth.MethodType;
					if (Operators.CompareString(methodType, "Internal", false) == 0)
					{
						// For internal methods, creating the instance is the whole check: a name
						// that cannot be resolved throws instead of reaching the OK status.
						var theObject = GetIMainInDomOutDom(meth.MethodCode);
						status.InnerText = "OK: " + id + ".";
					}
					else if (_iomMachine.CompilerCanBeLoaded(methodType))
					{
						var errorList = new List<string>();
						var codeList = new List<string>();

						// A compiler that loads but whose method type the evaluator does not
						// support leaves both lists empty, so that item reports OK.
						if (_iomMachine.MethodTypeSupported(methodType))
						{
							_iomMachine.GetBestCompilationResults(meth, errorList, codeList);
						}

						// Builds the status text. For id M1 with no errors, the text is "OK: M1."
						// and a newline, followed by one line per error and then one line per code
						// line.
						var csb = new StringBuilder();
						if (errorList.Count == 0)
						{
							csb.Append("OK: ");
						}
						else
						{
							csb.Append("ERROR: ");
						}
						csb.Append(id);
						csb.AppendLine(".");
						foreach (var line in errorList)
						{
							csb.Append(line);
							csb.AppendLine();
						}
						foreach (var line2 in codeList)
						{
							csb.Append(line2);
							csb.AppendLine();
						}
						status.InnerText = csb.ToString();
					}
					else
					{
						// Help text is supplied for one specific compiler name only; for any other
						// the fault message is empty.
						var cname = _iomMachine.GetCompilerName(methodType);
						var helpStr = "";
						if (Operators.CompareString(cname, "Microsoft.VJSharp.VJSharpCodeProvider", false) == 0)
						{
							helpStr = "Please load Microsoft Visual J# Redistributable Package on the server before attempting to run this type of method.";
						}
						XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, helpStr);
					}
				}
			}

			if (count == 0)
			{
				MakeResponseMessage(outDom, "ERROR: no methods provided.");
			}
		}

		/// <summary>
		/// With shortflag, returns only the inner exception's message when there is one, otherwise
		/// the outer message. Without it, builds a report of the message, source and stack trace,
		/// followed after three newlines by a section of the same shape for the inner exception.
		/// Only one level of inner exception is included.
		/// </summary>
		internal static string format_iome_exception(
			Exception e,
			string methodName,
			string methodType,
			bool shortflag
			)
		{
			if (shortflag)
			{
				// just return the main text of the inner exception
				if (e.InnerException != null)
				{
					return e.InnerException.Message;
				}
				return e.Message;
			}
			else
			{
				// generate a stack and source trace
				// return a long string with the exception report
				string inner_part = "";
				if (e.InnerException != null)
				{
					inner_part =
						Environment.NewLine +
						Environment.NewLine +
						Environment.NewLine + 
						"Inner Exception in server-side method " +
						methodName +
						" (Type is " + methodType + ") :" +
						Environment.NewLine +
						e.InnerException.Message +
						Environment.NewLine +
						Environment.NewLine +
						"Source :" +
						Environment.NewLine +
						Environment.NewLine +
						e.InnerException.Source +
						Environment.NewLine +
						Environment.NewLine +
						"Stack Trace :" +
						Environment.NewLine +
						Environment.NewLine +
						e.InnerException.StackTrace;
				}
				return
					"Exception in server-side method " +
					methodName +
					" (Type is " +
					methodType + ") :" +
					Environment.NewLine +
					e.Message +
					Environment.NewLine +
					Environment.NewLine +
					"Source :" +
					Environment.NewLine +
					Environment.NewLine +
					e.Source +
					Environment.NewLine +
					Environment.NewLine +
					"Stack Trace :" +
					Environment.NewLine +
					Environment.NewLine +
					e.StackTrace +
					inner_part;
			}
		}

		internal void ExecuteSystemEvent(CacheMethodInfo meth, XmlDocument inDom, XmlDocument outDom, EventSpecificData eventSpecificData, object eventData)
		{
			// The push marks a system event in progress. The finally block pops even when the
			// method throws, so a failure cannot leave later methods running without a permission
			// check.
			_systemEventsStack.Push(2);
			try
			{
				ExecuteMethod(meth, inDom, outDom, eventSpecificData, eventData);
			}
			finally
			{
				_systemEventsStack.Pop();
			}
		}

		/// <summary>
		/// Runs one method. The evaluator handles method types it supports, "Internal" methods run
		/// through GetIMainInDomOutDom, and any other type writes a fault. The permission check is
		/// skipped inside system events, inside server events, or for "SQL Process" called from
		/// another evaluated method.
		/// </summary>
		internal void ExecuteMethod(CacheMethodInfo meth, XmlDocument inDom, XmlDocument outDom, EventSpecificData eventSpecificData, object eventData)
		{
			var iomDisableSecurityCheck =
				_systemEventsStack.Count != 0 ||
				CCO.ServerEvents.ServerEventsStack.Count != 0 ||
				(Operators.CompareString("SQL Process", meth.Name, false) == 0 &&
				0 < _methodExecutionStack.Count);

			if (!iomDisableSecurityCheck)
			{
				Permissions.CheckPermissions4MethodExecution(meth);
			}

			// Prepares the response borders on outDom before any handler writes into it.
			XML.MakeBordersImplementation(outDom);

			if (_iomMachine == null) _iomMachine = new Evaluator(CCO);

			var methodType = meth.MethodType;

			if (_iomMachine.MethodTypeSupported(methodType))
			{
				// Snapshots the caller's identity list and restores it in the finally block, so
				// identity changes made inside the method do not outlast it, even on exceptions.
				IList<String> identities = null;
				var permissions = Aras.Server.Security.Permissions.Current;
				if (permissions != null)
				{
					identities = permissions.GetIdentitiesList();
				}

				// The push and pop bracket only the evaluation, so the depth counts methods
				// currently inside the evaluator, including nested ones.
				_methodExecutionStack.Push(meth.Name);
				try
				{
					_iomMachine.DoEval(meth, inDom, outDom, eventSpecificData, eventData);
				}
				finally
				{
					_methodExecutionStack.Pop();
					if (permissions != null)
					{
						permissions.SetIdentitiesList(identities.ToArray());
					}
				}
			}
			else if (Operators.CompareString(methodType, "Internal", false) == 0)
			{
				var thecode = meth.MethodCode;
				var theObject = GetIMainInDomOutDom(thecode);
				theObject.Main(inDom, outDom, eventData);
			}
			else
			{
				string s = CCO.ErrorLookup.Lookup(
					"ExecuteMethodByCacheXML_methodTypeNotSupported",
					methodType,
					meth.Name);
				XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, s);
			}
		}

		/// <summary>
		/// Substitution callback for SQL text. ISNULL, SUBSTRING, LENGTH and STRINGPLUS become the
		/// database's own syntax. A token "CAST a@b" yields a cast of expression a to the data type
		/// named b. Any other token is treated as an item name and turned into a table name.
		/// </summary>
		private string Tablenamesubstfcn(string val)
		{
			String[] args_list = null;

			if (string.Compare(val, "ISNULL", StringComparison.Ordinal) == 0)
			{
				return InnDatabase.sqlNull();
			}

			if (string.Compare(val, "SUBSTRING", StringComparison.Ordinal) == 0)
			{
				return InnDatabase.sqlSubstring();
			}

			if (string.Compare(val, "LENGTH", StringComparison.Ordinal) == 0)
			{
				return InnDatabase.sqlLength();
			}

			if (string.Compare(val, "STRINGPLUS", StringComparison.Ordinal) == 0)
			{
				return InnDatabase.sqlStringPlus();
			}

			if (string.Compare(val, 0, "CAST ", 0, "CAST ".Length, StringComparison.Ordinal) == 0)
			{
				String cast_string = val.Substring("CAST ".Length);
				args_list = cast_string.Split(new[] { '@' });
				return InnDatabase.sqlCast(args_list[0], DataTypesConverter.StringToInnDataTypes(args_list[1]));
			}

			return InnDatabase.GetTableName(val);
		}

		/// <summary>
		/// Runs every SQL or sql element of the request in document order and builds a Result
		/// element. SELECT statements add one Item per row, and other statements run without adding
		/// output.
		/// </summary>
		internal void ApplySqlInternal(XmlDocument inDom, XmlDocument passedOutDom)
		{
			if (inDom == null)
			{
				throw new ArgumentNullException("inDom");
			}

			if (passedOutDom == null)
			{
				throw new ArgumentNullException("passedOutDom");
			}

			var outDom = passedOutDom;
			var tempInnDB = InnDatabase;

			var sqlnodes = inDom.SelectNodes("//SQL | //sql");
			CCO.XML.MakeResponseMessage(outDom, "");
			var response = outDom.SelectSingleNode("//Result");

			foreach (XmlElement sqlnode in sqlnodes)
			{
				var cmd_str = sqlnode.InnerText;
				// Substitution runs only when the transform attribute is exactly "true".
				if (String.Equals(sqlnode.GetAttribute("transform"), "true", StringComparison.Ordinal))
				{
					cmd_str = Transformation.SubstitutionStage(ref cmd_str, Tablenamesubstfcn);
				}
				// The length test uses the untrimmed text and the prefix test the trimmed text,
				// ignoring case. A bare "SELECT" is therefore not read as a query, while "  select
				// id from t" is.
				if ((cmd_str.Length > "SELECT".Length) && (string.Compare(cmd_str.Trim(), 0, "SELECT", 0, "SELECT".Length, StringComparison.OrdinalIgnoreCase) == 0))
				{
					var actual_recordset = tempInnDB.ExecuteSelectCommand(cmd_str);
					while (!actual_recordset.Eof)
					{
						var item = outDom.CreateElement("Item");
						response.AppendChild(item);
						for (var i = 0; i <= actual_recordset.FieldCount - 1; i++)
						{
							// Null columns are left out of the Item. Column names become lowercase
							// with spaces turned into underscores, so "Created On" becomes
							// created_on.
							if (!actual_recordset.IsNull(i))
							{
								var db_n = actual_recordset.GetName(i);
								var normal_name = db_n.Replace(" ", "_").ToLower(CultureInfo.InvariantCulture);
								XML.SetItemProperty(item, normal_name, Conversions.ToString(actual_recordset[i]));
							}
						}
						actual_recordset.MoveNext();
					}
				}
				else
				{
					tempInnDB.ExecuteSQL(cmd_str);
				}
			}
		}

		#region Methods
		/// <summary>
		/// Builds a relationship of the type named in relName from a copy of the request item.
		/// itemDom also serves as the working response: a fault left in it is copied to
		/// responseDom, otherwise the new relationship item is returned inside fresh borders.
		/// </summary>
		internal void NewRelationship(XmlDocument itemDom, XmlDocument responseDom)
		{
			var xnode = CCO.XML.GetNotNullRequestItem(itemDom);
			string relName = null;
			relName = xnode.GetAttribute("relName");
			if (Operators.CompareString(relName, "", false) == 0)
			{
				var message = CCO.ErrorLookup.Lookup("newRelationship_InternalError");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, message, "NewRelationship: GetAttribute of type returned an empty string");
			}
			else
			{
				var relatedItemId = xnode.GetAttribute("relatedID");
				var relDom = XML.CreateNewXMLDocument();
				relDom.LoadXml(xnode.OuterXml);
				var relNode = relDom.DocumentElement;
				CreateNewRelationshipInternal(relName, relNode, relatedItemId, itemDom);
				if (XML.HasAnyFault(itemDom))
				{
					XML.CopyXmlDocument(responseDom, itemDom);
				}
				else
				{
					var resultNode = MakeBordersInternal(responseDom);
					resultNode.AppendChild(responseDom.ImportNode(CCO.XML.GetNotNullResponseItem(relDom), true));
				}
			}
		}

		#region Wholecloth
		/// <summary>
		/// Leaves the item itself untouched and applies only its relationships, once per id the
		/// request selects. For each id it returns a bare Item carrying type, typeId and id, or
		/// only the first fault.
		/// </summary>
		internal void SkipItem(XmlDocument inDom, XmlDocument outDom)
		{
			var itemNode = CCO.XML.GetNotNullRequestItem(inDom);
			ItemTypeInfo itemTypeDescr = CCO.Cache.GetItemTypeFromCache(itemNode);
			string itemTypeName = itemTypeDescr.Name;
			string itemTypeId = itemTypeDescr.Id;
			outDom.RemoveAll();

			var idsToProcess = CCO.Utilities.GetIdsToProcess(CCO.ErrorLookup, itemNode, itemTypeDescr);

			var propertiesList = itemTypeDescr.GetProperties(CCO.Cache);
			PropertyInfo propInfo;
			var itemPropertyList = new StringBuilder();
			// Builds an XPath union of the item-typed properties. Cutting the last three
			// characters removes the trailing " | ", so owner and manager give "owner | manager".
			for (var index = 0; index <= propertiesList.Count - 1; index++)
			{
				propInfo = propertiesList[index];
				if (propInfo.Data_type == InnovatorDataType.item_)
				{
					itemPropertyList.Append(propInfo.Name);
					itemPropertyList.Append(" | ");
				}
			}
			var itemNodesList = itemNode.SelectNodes(itemPropertyList.ToString(0, itemPropertyList.Length - 3));
			foreach (XmlNode node in itemNodesList)
			{
				CCO.XML.GetRelId(itemNode, node.LocalName);
			}

			var response = CreateXMLDocument();
			var responseBorder = MakeBordersInternal(outDom);
			var newItemDom = outDom.CreateElement("Item");
			newItemDom.SetAttribute("type", itemTypeName);
			newItemDom.SetAttribute("typeId", itemTypeId);

			for (int i = 0; i <= idsToProcess.Length - 1; i++)
			{
				// Setting the request's id per pass makes ApplyItemRelationships use that id as
				// source_id for each row.
				itemNode.SetAttribute("id", idsToProcess[i]);

				newItemDom.SetAttribute("id", idsToProcess[i]);

				CCO.ApplyItem.ApplyItemRelationships(itemNode, response);
				if (XML.HasAnyFault(response))
				{
					XML.CopyXmlDocument(outDom, response);
					// On a fault, outDom is overwritten with that fault and the remaining ids are
					// not processed.
					break;
				}

				// newItemDom is reused across ids, so a shallow clone snapshots its current
				// attributes into the response.
				responseBorder.AppendChild(newItemDom.CloneNode(false));
			}
		}
		#endregion // Wholecloth

		#region Edit functions

		/// <summary>
		/// Edits existing item(s).
		/// <para />
		/// Example of item#'s specification:
		/// <example>
		/// <c>
		/// &lt;Item type='itemtype' id='item id'&gt;
		/// </c>
		/// </example>
		/// </summary>
		/// <param name="itemDom">Specifies item#'s to modify.</param>
		/// <param name="responseDom"></param>
		public void EditItem(XmlDocument itemDom, XmlDocument responseDom)
		{
			// Plain edits use default instructions. Only relationship edits reach the overload
			// that can postpone unique-constraint changes.
			EditItem(itemDom, new EditItemInstructions(), responseDom);
		}

		private void EditItem(XmlDocument itemDom, EditItemInstructions instaructions, XmlDocument responseDom)
		{
			EditItem_Implementation(itemDom, instaructions, responseDom);
		}

		
		/// <returns> Null when no item is found.</returns>
		private string[] EditItem_GetIdsToProcess(ItemTypeInfo itemType, XmlElement item)
		{
			// Works on a clone, so the request item keeps its id and where. For a versionable
			// type, id X becomes the filter "id='X' AND is_current='1'" with quotes doubled, and a
			// where filter gets an is_current prefix. When no item matches, the method returns
			// null instead of throwing.
			var workItem = (XmlElement) item.CloneNode(true);
			if (itemType.Is_versionable)
			{
				//Only current version is editable for versionable item types
				var itemId = workItem.GetAttribute("id");

				string newWhereCondition = null;

				if (itemId.Length > 0)
				{
					newWhereCondition = string.Format(CultureInfo.InvariantCulture, "id='{0}' AND is_current='1'", itemId.Replace("'", "''"));
				}
				else
				{
					var oldWhereCondition = workItem.GetAttribute("where");
					if (!string.IsNullOrEmpty(oldWhereCondition))
					{
						newWhereCondition = "is_current='1' AND " + utilities.WhereClauseHelper.ValidateAndEscapeWhereClause(oldWhereCondition);
					}
				}

				if (newWhereCondition != null)
				{
					workItem.SetAttribute("where", newWhereCondition);
					workItem.RemoveAttribute("id");
				}
			}

			string[] result = null;

			try
			{
				result = CCO.Utilities.GetIdsToProcess(CCO.ErrorLookup, workItem, itemType);
			}
			catch (ItemNotFoundException)
			{
				//Don't throw exceptions when there is no item found
				result = null;
			}

			return result;
		}

		/// <summary>
		/// Locks the matched items, updates them by explicit id, unlocks the updated ones, and then
		/// either lists them as type-and-id stubs or fetches them in full. An update fault is
		/// thrown as InnovatorServerException.
		/// </summary>
		private void EditItem_Implementation(XmlDocument inDom, EditItemInstructions instructions, XmlDocument responseDom)
		{
			responseDom.LoadXml("<empty />");

			var innerResourceBorder = XML.MakeBordersImplementation(responseDom);

			if (instructions == null)
			{
				throw new ArgumentNullException("instructions");
			}

			var item = CCO.XML.GetNotNullRequestItem(inDom);
			var itemType = CCO.Cache.GetItemTypeFromCache(item);
			// When the request's get flag is off, the response only lists type and id for each
			// edited item. When it is on, the full get at the end fills the response.
			var addItemBackAfterEditting = !XML.GetDoGetItemFlag(item);

			var itemIds = EditItem_GetIdsToProcess(itemType, item);

			/*
			 * null shows that there is nothing to edit
			 */
			if (itemIds == null)
			{
				return;
			}

			var internalGetItemsResultDOM = CreateXMLDocument();

			item.SetAttribute("doGetItem", "0");
			ItemCriteria itemCriteria;
			try
			{
				itemCriteria = new ItemCriteria(CCO.ErrorLookup, "[ID]", itemIds);
				CCO.LockUnlock.LockItem(CCO.DB.InnDatabase, CCO.XML, CCO.Cache, CCO.Variables, CCO.ErrorLookup, CCO.ServerEvents, CCO.GetItem, CCO.AddItem, CCO.Permissions, itemType, itemCriteria, item, responseDom);
			}
			catch (ItemIsAlreadyLockedException)
			{
			}

			CCO.UpdateItem.UpdateItem_Implementation(inDom, responseDom, instructions.UpdateInstructions, itemIds);
			if (XML.HasAnyFault(responseDom))
			{
				throw new InnovatorServerException(responseDom);
			}

			var unlockedIds = new List<string>();
			var resultNode = XML.GetResultNodeFromResponse(responseDom);
			var updatedItems = resultNode.SelectNodes("Item");
			// Only ids the update actually returned are collected, and these are the ones unlocked
			// and reported.
			for (var i = 0; i < updatedItems.Count; i++)
			{
				string id = ((XmlElement)updatedItems[i]).GetAttribute("id");
				unlockedIds.Add(id);
				if (addItemBackAfterEditting)
				{
					XmlElement addedItemElement = XML.AppendNewNode(innerResourceBorder, "Item");
					addedItemElement.SetAttribute("type", itemType.Name);
					addedItemElement.SetAttribute("id", id);
				}
			}

			item.SetAttribute("doGetItem", "0");
			CCO.LockUnlock.UnlockItems(
				CCO.DB.InnDatabase,
				CCO.XML,
				CCO.Cache,
				CCO.Variables,
				CCO.ErrorLookup,
				CCO.ServerEvents,
				CCO.DeleteItem,
				itemType,
				unlockedIds.ToArray(),
				inDom);

			if (!addItemBackAfterEditting)
			{
				// Fetches all edited items in one get. For ids A and B it builds <Item type='T'
				// idlist='A,B' />.
				internalGetItemsResultDOM.LoadXml(
					"<Item type='" + itemType.Name + "' idlist='" + String.Join(",", unlockedIds) + "' />");
				CCO.GetItem.GetItemInternal(internalGetItemsResultDOM, responseDom);
			}
		}
		#endregion Edit functions
		#region Merge Functions
		/// <summary>
		/// 
		/// </summary>
		/// <param name="itemDom"></param>
		/// <param name="responseDom"></param>
		internal void MergeItem(XmlDocument itemDom, ref XmlDocument responseDom)
		{
			// Merges without additional add information.
			MergeItem(itemDom, null, ref responseDom);
		}
		/// <summary>
		/// 
		/// </summary>
		/// <param name="itemDom"></param>
		/// <param name="additionalItemInfo"></param>
		/// <param name="responseDom"></param>
		internal void MergeItem(XmlDocument itemDom, AddItemProxy.AddItemImplementationAdditionalInfo additionalItemInfo, ref XmlDocument responseDom)
		{
			// Adds the item when no row matches its id criteria and edits it otherwise. Locking on
			// the item type name plus the SQL clause serializes concurrent merges of the same key,
			// so two merges cannot both see no row and both add.
			var item = CCO.XML.GetNotNullRequestItem(itemDom);

			var itemType = CCO.Cache.GetItemTypeFromCache(item);
			// The get attribute is set before the criteria are built, so both the add and the edit
			// branches see it.
			XML.SetDoGetItemAttribute(CCO.Cache, item);
			var where_clause = new ItemCriteria(CCO.ErrorLookup, "[ID]", item);

			CCO.Transaction.LockMergeForKey(itemType.Name + where_clause.SqlClause);

			var buildSQL_select_str = InnDatabase.GetTableName(itemType);

			var inParameters = new InnovatorDBCommandParameterCollection(where_clause);
			var sqlCmd =
				"SELECT id" +
				Environment.NewLine +
				"FROM   " +
				buildSQL_select_str +
				Environment.NewLine +
				"WHERE  " +
				where_clause.SqlClause;
			var result = InnDatabase.ExecuteSelectCommand(sqlCmd, inParameters);
			if (result.Eof)
			{
				CCO.AddItem.AddItem(itemDom, additionalItemInfo, responseDom);
			}
			else
			{
				EditItem(itemDom, responseDom);
			}
		}
		#endregion Merge Functions

		#endregion
		#endregion // Private

		#region ISolution Members

		/// <summary>
		/// Public entry kept for existing callers. The ref parameters are not reassigned, so
		/// callers' variables are unchanged.
		/// </summary>
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
		public void ApplyItem(ref XmlDocument inDom, ref XmlDocument outDom)
		{
			ApplyItem_Internal(inDom, outDom);
		}

		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		public void ApplyMethod(ref XmlDocument inDom, ref XmlDocument outDom)
		{
			ApplyMethodInternal(inDom, outDom);
		}

		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "2#")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "3#")]
		public bool ExecuteMethodByName(ref XmlDocument inDom, ref XmlDocument outDom, ref string methodName, ref bool mustBeCalled)
		{
			// mustBeCalled keeps the value the caller passed, since the internal overload does not
			// assign it.
			return ExecuteMethodByNameInternal(inDom, outDom, methodName, ref mustBeCalled);
		}

		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "2#")]
		public bool ExecuteMethodByName(ref XmlDocument inDom, ref XmlDocument outDom, ref string methodName)
		{
			return ExecuteMethodByNameInternal(inDom, outDom, methodName);
		}

		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		public void ApplySQL(ref XmlDocument inDom, ref XmlDocument passedOutDom)
		{
			// Same null checks apply: a null request or response document throws
			// ArgumentNullException.
			ApplySqlInternal(inDom, passedOutDom);
		}
		#endregion
	}
}
