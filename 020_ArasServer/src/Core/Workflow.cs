/*
 * Turns workflow map templates into workflow process items and then runs them: it instantiates,
 * starts, closes and cancels processes, checks map structure, and records votes on activities.
 * Instantiation reads map rows from the database and builds one Workflow Process element with its
 * activities, paths, conditions, assignments and variables, which AddItemImpl then stores. Voting
 * goes through EvaluateActivityInternal: it checks the request, saves task and variable values,
 * and then delegates, refuses, escalates or tallies votes to pick the paths that complete the
 * activity. Activity events go through ExecuteActivityMethodsPromotionsAndSendEmail, which runs
 * methods, then lifecycle promotions, then queues emails. A process must be instantiated and
 * linked to its item by a Workflow relationship before it is started, and the only state the class
 * keeps is the cached activity-assignment table name.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml;
using Aras.Server.Security;
using System.Diagnostics.CodeAnalysis;
using Aras.Workflow;

namespace Aras.Server.Core
{
	/// <summary>
	/// Serves both the IWorkflow interface and direct server callers; most public members that take
	/// ref documents only forward to an internal method that does the work.
	/// </summary>
	public class Workflow : CCProxy, IWorkflow
	{
		internal Workflow(CallContext callContext) : base(callContext)
		{
		}

		/// <summary>
		/// The explicit interface member forwards to the public ref overload, which reaches
		/// StartWorkflowInternal, so both entry points start processes the same way.
		/// </summary>
		void IWorkflow.StartWorkflow(ref XmlDocument itemDom, ref XmlDocument responseDom)
		{
			StartWorkflow(ref itemDom, ref responseDom);
		}

		/// <summary>
		/// Forwards to the list overload near the end of the class, which instantiates, links and
		/// starts one process per item id.
		/// </summary>
		void IWorkflow.StartWorkflow(ItemTypeInfo itemTypeInfo, IList<string> idlist, string workflowMapId)
		{
			StartWorkflow(itemTypeInfo, idlist, workflowMapId);
		}

		/// <summary>
		/// Caches the physical name of the activity assignment table so that later queries in this
		/// instance do not resolve it again.
		/// </summary>
		string _activityAssignmentTbl;
		internal string TableActivityAssignment
		{ get {
			// Resolved on first read. If GetTableName returned an empty string, the check stays
			// true and the name is looked up again on every later read.
			if (string.IsNullOrEmpty(_activityAssignmentTbl)) {
				_activityAssignmentTbl = CallContext.DB.InnDatabase.GetTableName("ACTIVITY_ASSIGNMENT");
			}
			return _activityAssignmentTbl;
		}}

		/// <summary>
		/// Maps a workflow event to the lowercase string stored in the event column of activity
		/// email rows and used as the event name in email context, e.g. OnVote gives "on_vote". An
		/// event outside the nine handled ones gives null, so an email query using it finds no
		/// rows.
		/// </summary>
		static internal string WorkflowEventToString(Aras.Workflow.WorkflowEvent eventType)
		{
			string result = null;
			if (eventType == Aras.Workflow.WorkflowEvent.OnActivate)
				result = "on_activate";
			else if (eventType == Aras.Workflow.WorkflowEvent.OnAssign)
				result = "on_assign";
			else if (eventType == Aras.Workflow.WorkflowEvent.OnClose)
				result = "on_close";
			else if (eventType == Aras.Workflow.WorkflowEvent.OnDelegate)
				result = "on_delegate";
			else if (eventType == Aras.Workflow.WorkflowEvent.OnDue)
				result = "on_due";
			else if (eventType == Aras.Workflow.WorkflowEvent.OnEscalate)
				result = "on_escalate";
			else if (eventType == Aras.Workflow.WorkflowEvent.OnRefuse)
				result = "on_refuse";
			else if (eventType == Aras.Workflow.WorkflowEvent.OnRemind)
				result = "on_remind";
			else if (eventType == Aras.Workflow.WorkflowEvent.OnVote)
				result = "on_vote";
			else
				result = null;
			return result;
		}

		/// <summary>
		/// Same mapping as WorkflowEventToString, but to EventSpecificData values; the result
		/// starts as None, so any event not listed falls through to None.
		/// </summary>
		static internal EventSpecificData WorkflowEventToEventSpecificData(Aras.Workflow.WorkflowEvent eventType)
		{
			EventSpecificData result = EventSpecificData.None;
			if (eventType == Aras.Workflow.WorkflowEvent.OnActivate)
				result = EventSpecificData.OnActivate;
			else if (eventType == Aras.Workflow.WorkflowEvent.OnAssign)
				result = EventSpecificData.OnAssign;
			else if (eventType == Aras.Workflow.WorkflowEvent.OnClose)
				result = EventSpecificData.OnClose;
			else if (eventType == Aras.Workflow.WorkflowEvent.OnDelegate)
				result = EventSpecificData.OnDelegate;
			else if (eventType == Aras.Workflow.WorkflowEvent.OnDue)
				result = EventSpecificData.OnDue;
			else if (eventType == Aras.Workflow.WorkflowEvent.OnEscalate)
				result = EventSpecificData.OnEscalate;
			else if (eventType == Aras.Workflow.WorkflowEvent.OnRefuse)
				result = EventSpecificData.OnRefuse;
			else if (eventType == Aras.Workflow.WorkflowEvent.OnRemind)
				result = EventSpecificData.OnRemind;
			else if (eventType == Aras.Workflow.WorkflowEvent.OnVote)
				result = EventSpecificData.OnVote;
			return result;
		}

		/// <summary>
		/// Fills outDom with a new workflow map from the Workflow.xml template, giving every Item a
		/// fresh id while keeping the map's paths attached to the same activities.
		/// </summary>
		internal void NewWorkflowMap(XmlDocument outDom)
		{
			CCO.XML.LoadTemplate(outDom, "Workflow.xml");
			// Each Item in the template is renamed in turn, and the two inner loops repoint every
			// Workflow Map Path whose related_id or source_id still holds the old id. For example,
			// an activity with template id A becomes N, and a path whose source_id was A now reads
			// N, so the graph keeps its shape.
			foreach (XmlElement item in outDom.SelectNodes("//Item"))
			{
				string newid = CCO.Utilities.NewId();
				string oldId = item.GetAttribute("id");
				item.SetAttribute("id", newid);
				// The old id is spliced into the XPath text, so the path match depends on the
				// template's ids being plain text values.
				foreach (XmlNode rel in outDom.SelectNodes("//Item[@type='Workflow Map Path' and related_id='" + oldId + "']"))
					rel.SelectSingleNode("related_id").InnerText = newid;
				foreach (XmlNode rel in outDom.SelectNodes("//Item[@type='Workflow Map Path' and source_id='" + oldId + "']"))
					rel.SelectSingleNode("source_id").InnerText = newid;
			}
			// The renamed root is cloned before MakeBordersInternal runs on outDom, so the
			// finished map is kept whatever that call does to the document, and is then imported
			// under the node it returns.
			var tmp = outDom.DocumentElement.CloneNode(true);
			var resultNode = CCProxy.MakeBordersInternal(outDom);
			resultNode.AppendChild(resultNode.OwnerDocument.ImportNode(tmp, true));
		}

		/// <summary>
		/// Single-source overload: wraps one element in a one-entry dictionary keyed by the
		/// template id, so the template rows for that id are copied under sourceItem.
		/// </summary>
		internal void CopyRelationshipsFromTemplate(XmlElement sourceItem, string templateId, ItemTypeInfo templateRelationship, string relationshipName, string itemPropertyMode)
		{
			var node = new Dictionary<string, XmlElement>(1);
			node.Add(templateId, sourceItem);
			CopyRelationshipsFromTemplate(node, templateRelationship, relationshipName, itemPropertyMode);
		}

		/// <summary>
		/// Copies template relationship rows onto new XML items. It reads every row of
		/// templateRelationship whose source_id is a dictionary key, in SORT_ORDER order, and for
		/// each row creates a relationshipName relationship under the element mapped to that row's
		/// source_id, related to the row's related_id. itemPropertyMode decides what else is
		/// copied: "variable" and "task" store the template row id (plus the default value for
		/// variables), and anything else copies all matching non-system columns.
		/// </summary>
		internal void CopyRelationshipsFromTemplate(Dictionary<string, XmlElement> dictionary, ItemTypeInfo templateRelationship, string relationshipName, string itemPropertyMode)
		{
			XmlDocument relDom = XML.CreateNewXMLDocument();
			string selectFields = templateRelationship.GetPropertyNamesForSelectAll(CCO.Cache);
			// One criteria over all dictionary keys, so a single query covers every source element
			// instead of one query per activity or path.
			var sourceIdCrit = new ItemCriteria(CCO.ErrorLookup, "source_id", dictionary.Keys.ToArray());
			var command = new InnovatorDBCommandParameterCollection(sourceIdCrit);
			string sOSql = " SELECT " + selectFields + " FROM " + InnDatabase.GetTableName(templateRelationship) +
				" WHERE " + sourceIdCrit.SqlClause + " ORDER BY [SORT_ORDER]";
			ItemTypeInfo relationshipType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, relationshipName);
			InnovatorDataSet rsStepActivities = InnDatabase.ExecuteSelectCommand(sOSql, command);
            while (!rsStepActivities.Eof)
			{
				// related_id may be null in the template row; the null default is passed on to
				// CreateNewRelationship as is.
				string relatedActivityTemplate = Aras.VisualBasic.CompilerServices.Conversions.ToString(rsStepActivities["related_id", null]);
				// The WHERE clause limits rows to dictionary keys, so this lookup finds an element
				// for every row returned.
				XmlElement item = dictionary[Aras.VisualBasic.CompilerServices.Conversions.ToString(rsStepActivities["source_id"])];
				var newRel = CCO.XML.CreateNewRelationship(relationshipName, item, relatedActivityTemplate, relDom);
				// sort_order is copied as text from the template so relationships keep their
				// template order.
				XML.SetItemProperty(newRel, "sort_order", Aras.VisualBasic.CompilerServices.Conversions.ToString(rsStepActivities["sort_order"]));
				switch (itemPropertyMode)
				{
					case "variable":
						// In variable mode the new row points at the template row (an Activity
						// Variable) through its id, and the variable's default_value becomes the
						// starting value, or "" when it is null.
						XML.SetItemProperty(newRel, "variable", Aras.VisualBasic.CompilerServices.Conversions.ToString(rsStepActivities["id"]));
						XML.SetItemProperty(newRel, "value", Aras.VisualBasic.CompilerServices.Conversions.ToString(rsStepActivities["default_value", ""]));
						break;
					case "task":
						// In task mode only the template task id is stored; the completion fields
						// of the new value row are left unset.
						XML.SetItemProperty(newRel, "task", Aras.VisualBasic.CompilerServices.Conversions.ToString(rsStepActivities["id"]));
						break;
					default:
						// The dataset is positioned on the current row, and
						// FillNodeWithNonSystemProps reads only that row, so it must run before
						// MoveNext.
						FillNodeWithNonSystemProps(rsStepActivities, relationshipType, newRel);
						break;
				}
				rsStepActivities.MoveNext();
			}
		}

		// == Check the workflow map for unreachable activities ==
		private void CheckEntryExitPathForAllActivities(string id)
		{
			string actTbl = InnDatabase.GetTableName("ACTIVITY_TEMPLATE");
			string wmpTbl = InnDatabase.GetTableName("WORKFLOW_MAP_PATH");
			string wmaTbl = InnDatabase.GetTableName("WORKFLOW_MAP_ACTIVITY");
			// The two LEFT JOINs multiply rows per activity, but COUNT over a column skips NULLs,
			// so a count is 0 exactly when no path exists on that side. For example, an activity
			// with two exits and one entry yields two joined rows and counts of 2 and 2, which
			// passes; an activity with no entry yields a zero entry count and fails.
			string sqlQuery = "SELECT * " + 
								"FROM   (SELECT [act].[ID]              AS [activity_id], " +
												"[act].[name], " +
												"COUNT([wmp_exit].[id])  AS [exit_path_count], " +
												"COUNT([wmp_entry].[id]) AS [entry_path_count] " +
											"FROM   " + actTbl + " AS [act] " +
												"INNER JOIN " + wmaTbl + " AS [wma] " +
													"ON [act].[id] = [wma].[related_id] " +
												"LEFT OUTER JOIN " + wmpTbl + " AS [wmp_exit] " +
													"ON [act].[id] = [wmp_exit].[source_id] " +
												"LEFT OUTER JOIN " + wmpTbl + " AS [wmp_entry] " +
													"ON [act].[id] = [wmp_entry].[related_id] " +
											"WHERE  [wma].[source_id] = @source_id " +
												"AND [act].[is_start] <> @is_start " +
												"AND [act].[is_end] <> @is_end " +
											"GROUP  BY [act].[id], " +
													"[act].[name]) t ";

			// The start and end flags are compared as "1", so start and end activities are
			// excluded from the check; they are validated separately by
			// ValidateWorkflowMapInternal.
			InnovatorDBCommandParameterCollection parms = new InnovatorDBCommandParameterCollection();
			parms.Add("@source_id", InnovatorDataType.item_, id);
			parms.Add("@is_start", InnovatorDataType.boolean_, "1");
			parms.Add("@is_end", InnovatorDataType.boolean_, "1");

			InnovatorDataSet ds = InnDatabase.ExecuteSelectCommand(sqlQuery, parms);

			// Columns are read by position from SELECT * over the derived table: 0 is activity_id,
			// 1 is name, 2 is exit_path_count and 3 is entry_path_count. The first failing
			// activity throws, and the message does not name it.
			for (; !ds.Eof; ds.MoveNext())
				if (Aras.VisualBasic.CompilerServices.Conversions.ToLong(ds[2]) < 1 || Aras.VisualBasic.CompilerServices.Conversions.ToLong(ds[3]) < 1)
				{
					XmlDocument responseDom = XML.CreateNewXMLDocument();
					string errorMessage = CCO.ErrorLookup.Lookup("CheckEntryExitPath_InternalError");
					XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errorMessage);
					throw new InnovatorServerException((XmlNode)responseDom);
				}
		}
#pragma warning restore 1591

		/// <summary>
		/// Creates new workflow process using specified workflow map. If there is no workflowmapid in XMLDocument, default workflow map for given item type is used. 
		/// </summary>
		/// <remarks>
		/// <example>
		///	input:
		///		<Result>
		///			<WorkflowMap>workflow_map_id</WorkflowMap>
		///			<Item type='item_type_name' id='item_id' />
		///		</Result>
		///	<example>
		///	out:
		///		<Result type='Workflow Process' id='workflow_instance_id' />
		///	</example>
		/// </example>
		/// </remarks>
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		public void InstantiateWorkflow(ref XmlDocument inDom, ref XmlDocument outDom)
		{
            // The ref parameters are only passed through; the document objects are never replaced.
            InstantiateWorkflowInternal(inDom, outDom);
		}

        /// <summary>
        /// <para xml:lang="en">Internal</para> 
        /// <para xml:lang="ru">Внутренний</para>
        /// </summary>
        public void InstantiateWorkflowInternal(XmlDocument inDom, XmlDocument outDom)
		{
			// No extra parameters are passed, so the new process is named after the attached
			// item's keyed_name and has no parent activity.
			InstantiateWorkflow_implementation(inDom, null, outDom);
		}

		/// <summary>
		/// Convenience overload without subflow parameters; the process takes its name from the
		/// attached item.
		/// </summary>
		internal void InstantiateWorkflow(string workflowMapId, string typeName, string itemId, XmlDocument outDom)
		{
			InstantiateWorkflow(workflowMapId, typeName, itemId, null, outDom);
		}

		/// <summary>
		/// Builds the request shape that InstantiateWorkflow_implementation reads: a body holding
		/// InstantiateWorkflow, which holds the WorkflowMap property and an Item carrying the
		/// attached item's type and id.
		/// </summary>
		private void InstantiateWorkflow(string workflowMapId, string typeName, string itemId, Dictionary<string, string> additionalParams, XmlDocument outDom)
		{
			XmlDocument dom = XML.CreateNewXMLDocument();
			XmlElement body = CCO.XML.MakeBody(dom, false);
			XmlElement item = dom.CreateElement("InstantiateWorkflow");
            body.AppendChild(item);
			// body works as a cursor: after each append it moves to the new child, so the next
			// element nests one level deeper.
			body = item;
            XML.SetItemProperty(body, "WorkflowMap", workflowMapId);
			item = dom.CreateElement("Item");
            body.AppendChild(item);
			body = item;
            body.SetAttribute("type", typeName);
            body.SetAttribute("id", itemId);
            // additionalParams may hold NewProcessName and ParentActivity; subflow activation
            // passes both, and other callers pass null.
            InstantiateWorkflow_implementation(dom, additionalParams, outDom);
		}

		/// <summary>
		/// Creates a Workflow Process from a map for one attached item. It checks that the map is
		/// allowed for the item's type, builds the process element in responseDom with activities,
		/// relationships, assignments, paths and variables copied from the map's template rows,
		/// adds it through AddItemImpl, and marks the result with wf_is_default. Failures before
		/// the add throw; a fault from the add is left in responseDom.
		/// </summary>
		private void InstantiateWorkflow_implementation(XmlDocument itemDom, IDictionary<string, string> additionalParams, XmlDocument responseDom)
		{
			string newProcessName = "";
			string parentActivityId = "";

			if (additionalParams != null)
			{
				// TryGetValue sets the out value to null when the key is missing, replacing the ""
				// default; the IsNullOrEmpty checks below treat null and "" alike.
				additionalParams.TryGetValue("NewProcessName", out newProcessName);
				additionalParams.TryGetValue("ParentActivity", out parentActivityId);
			}

			// The map id is taken from the first WorkflowMap element anywhere in the request, not
			// only from the request item.
			XmlElement workflowMapIdFromRequest = (XmlElement)itemDom.SelectSingleNode("//WorkflowMap");
			if (workflowMapIdFromRequest == null)
			{
                XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault,
                    CCO.ErrorLookup.Lookup("InstantiateWorkflow_implementation_FailedGetWFMap"),
                    "Workflow: InstantiateWorkflow_implementation: SelectSingleNode of WorkflowMap returned Nothing.");
                // The fault is written into responseDom and then thrown, so callers catching the
                // exception and callers reading responseDom see the same message.
                throw new InnovatorServerException(responseDom);
			}

			// The id is not checked here; an unknown or disallowed map id is caught by the
			// allowed-workflow query below, which then returns no row.
			string wfMapId = workflowMapIdFromRequest.InnerText;

			XmlElement requestItem = CCO.XML.GetNotNullRequestItem(itemDom);

			ItemTypeInfo attachedItemTypeInfo = CCO.Cache.GetItemTypeFromCache(requestItem);
			string attachedItemId = requestItem.GetAttribute("id");

			//
			// Quick sanity test of item type id, id, and workflow map id
			//
			InnovatorDataSet row = DB.GetItemInfoFromDatabase(
					InnDatabase, CCO.ErrorLookup, attachedItemTypeInfo
					, new[] { "keyed_name", "team_id" }, new ItemCriteria(CCO.ErrorLookup, "id", attachedItemId));

			// team_id may be null; CopyAssignments uses it to expand team-role assignments into
			// team members.
			string teamId = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["team_id", null]);
			// A caller-supplied name wins; subflows pass "Parent process: Activity" here, and
			// otherwise the attached item's keyed_name is used.
			if (string.IsNullOrEmpty(newProcessName))
				newProcessName = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["keyed_name", ""]);

			// The map must be listed in ALLOWED_WORKFLOW for the attached item's ItemType; the
			// same row also tells whether it is that type's default map.
			string Sql = " " +
	            "\r\nSELECT aw.id awid, " +
				"       aw.is_default, " +
				"       it.id itid " +
	            "\r\nFROM   " + InnDatabase.GetTableName("ALLOWED_WORKFLOW") + " aw, " +
				"       " + InnDatabase.GetTableName("ITEMTYPE") + " it " +
	            "\r\nWHERE  aw.source_id = it.id " +
	            "       AND it.id = @it_id " +
	            "       AND aw.related_id = @wfm_id ";

			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@it_id", InnovatorDataType.item_, attachedItemTypeInfo.Id);
			parameters.Add("@wfm_id", InnovatorDataType.item_, wfMapId);

			row = InnDatabase.ExecuteSelectCommand(Sql, parameters);
			// No row means the map is not allowed for this ItemType, so nothing is created and the
			// request fails.
			if (row.Eof)
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault,
					CCO.ErrorLookup.Lookup("InstantiateWorkflow_implementation_WFNotAllowed"));
                throw new InnovatorServerException(responseDom);
			}

			// is_default defaults to "0" when null; it is passed back as wf_is_default, which
			// InstantiateWorkflowIfRequired uses to decide whether to start the process at once.
			string isDefaultWf = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["is_default", "0"]);

			//
			// Create Process
			//
			ItemTypeInfo wfProcessType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Workflow Process");
			// The new process element lives in responseDom and already carries a generated id,
			// which GetNotEmptyId reads below.
			XmlElement process = CCO.XML.CreateNewItem(wfProcessType, responseDom);
			var wfMapType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Workflow Map");
			ItemTypeInfo wfMapPathType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Workflow Map Path");
			ItemTypeInfo wfMapActivityType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Workflow Map Activity");
			ItemTypeInfo preconditionTemplateType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Workflow Map Path Pre");
			ItemTypeInfo postconditionTemplateType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Workflow Map Path Post");
			ItemTypeInfo wfMapVariableType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Workflow Map Variable");
			ItemTypeInfo wfPathType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Workflow Process Path");
			ItemTypeInfo activityType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Activity");
			ItemTypeInfo activityTemplateType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Activity Template");
			ItemTypeInfo activityTemplateMethodType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Activity Template Method");
			ItemTypeInfo activityTemplateTaskType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Activity Template Task");
			ItemTypeInfo activityTemplateVarType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Activity Template Variable");
			ItemTypeInfo activityTemplateEmailType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Activity Template Email");
			ItemTypeInfo activityTemplateTransitionType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Activity Template Transition");

			string processId = CCO.XML.GetNotEmptyId(process);

			// Every map column is read, but FillNodeWithNonSystemProps copies only those whose
			// names are also Workflow Process properties; other columns are dropped by its
			// property lookup.
			Sql = " SELECT " + wfMapType.GetPropertyNamesForSelectAll(CCO.Cache) + " FROM " + InnDatabase.GetTableName("WORKFLOW_MAP") + " WHERE [id] = @id";

			parameters.Clear();
			parameters.Add("@id", InnovatorDataType.item_, wfMapId);
			row = InnDatabase.ExecuteSelectCommand(Sql, parameters);
			FillNodeWithNonSystemProps(row, wfProcessType, process);

			// Names are cut to 128 characters, so a 200-character keyed_name keeps its first 128.
			// An empty name falls back to the process's own id.
			if (!string.IsNullOrEmpty(newProcessName))
				newProcessName = Microsoft.VisualBasic.Strings.Left(newProcessName, 128);
			else
				newProcessName = processId; // unnamed process

			XML.SetItemProperty(process, "name", newProcessName);
			XML.SetItemProperty(process, "sub_of", parentActivityId);
			// copied_from_string records which map the process came from.
			XML.SetItemProperty(process, "copied_from_string", wfMapId);

			//
			// Load the activity templates of the map
			//
			var activities = new Dictionary<string, XmlElement>();
			string activityTemplateTable = InnDatabase.GetTableName(activityTemplateType);

			// Joins the map's activity links with their templates, so each row carries the link's
			// SORT_ORDER plus every template property.
			string Sql2 = 
				"\r\nSELECT wma.[SORT_ORDER],\r\n" + activityTemplateType.GetPropertyNamesForSelectAll(CCO.Cache) + 
				"\r\nFROM   " + activityTemplateTable + 
				"\r\n       INNER JOIN (SELECT [RELATED_ID], " +
								   "\r\n\t\t\t\t\t\t\t [SORT_ORDER] " +
								   "\r\n                   FROM   " + InnDatabase.GetTableName(wfMapActivityType) +
								   "\r\n                   WHERE  [SOURCE_ID] = @id) AS wma " +
				"\r\n         ON " + activityTemplateTable + ".ID = wma.[RELATED_ID] ";

			parameters.Clear();
			parameters.Add("@id", InnovatorDataType.item_, wfMapId);
			row = InnDatabase.ExecuteSelectCommand(Sql2, parameters);

			// The array is sized from RowsNumber and filled in one pass, advancing with MoveNext
			// at the end of each iteration.
			var idList = new string[row.RowsNumber];
			for (int i = 0; i <= row.RowsNumber - 1; i++)
			{
				var id_step_activity_template = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["id"]);
				idList[i] = id_step_activity_template;

				// With a null related id the relationship gets an empty related Item, which
				// becomes the new Activity read on the next lines.
				XmlElement WfProcessActivityRel = CCO.XML.CreateNewRelationship("Workflow Process Activity", process, null, responseDom);
					
				XML.SetItemProperty(WfProcessActivityRel, "sort_order", Aras.VisualBasic.CompilerServices.Conversions.ToString(row["sort_order", null]));
	
				var activityNode = (XmlElement)WfProcessActivityRel.SelectSingleNode("related_id/Item");

				// Template columns that share names with Activity properties are copied onto the
				// new activity.
				FillNodeWithNonSystemProps(row, activityType, activityNode);
				// Add throws if the same template id shows up twice among the map's activity rows,
				// so each template can back only one activity per process.
				activities.Add(id_step_activity_template, activityNode);

				row.MoveNext();
			}

			// The five template relationship types are copied in the same way; an empty mode
			// copies all matching non-system columns onto the new relationship.
			CopyRelationshipsFromTemplate(activities, activityTemplateMethodType, "Activity Method", "");
			CopyRelationshipsFromTemplate(activities, activityTemplateTaskType, "Activity Task", "");
			CopyRelationshipsFromTemplate(activities, activityTemplateVarType, "Activity Variable", "");
			CopyRelationshipsFromTemplate(activities, activityTemplateEmailType, "Activity EMail", "");
			CopyRelationshipsFromTemplate(activities, activityTemplateTransitionType, "Activity Transition", "");

			// Assignments are handled separately because team-based assignments expand into one
			// row per team member.
			CopyAssignments(activities, InnDatabase, CCO.Cache, teamId);

			string wfPathProperties = wfMapPathType.GetPropertyNamesForSelectAll(CCO.Cache);

			// An empty map skips the path query entirely, so no criteria is built over an empty id
			// list.
			if (idList.Length > 0)
			{
				// Selects every template path that leaves one of this map's activities.
				var sourceAct = new ItemCriteria(CCO.ErrorLookup, "[SOURCE_ID]", idList);
				Sql2 = " SELECT " + wfPathProperties + " FROM " + InnDatabase.GetTableName("WORKFLOW_MAP_PATH") + " WHERE " + sourceAct.SqlClause;

				parameters.Clear();
				parameters.Add(sourceAct);
				row = InnDatabase.ExecuteSelectCommand(Sql2, parameters);
				if (!row.Eof)
				{
					var idBind = new Dictionary<string, XmlElement>(row.RowsNumber);
					
					while (!row.Eof)
					{
						string templatePathId = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["ID"]);
						string templateSourceActivityId = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["SOURCE_ID", ""]);
						string templateRelatedActivityId = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["RELATED_ID", ""]);
						// Every row's SOURCE_ID is in idList, so this lookup succeeds; the related
						// activity is looked up the same way below and must also be one of the
						// map's templates.
						var sourceActivity = activities[templateSourceActivityId];
						// The relationship is created with the template's related id and is then
						// repointed by the SetItemProperty calls below.
						var PathRel = CCO.XML.CreateNewRelationship("Workflow Process Path", sourceActivity, templateRelatedActivityId, responseDom);
						XML.SetItemProperty(PathRel, "sort_order", Aras.VisualBasic.CompilerServices.Conversions.ToString(row["sort_order"]));
						// The explicit source_id and related_id writes come after this copy, so
						// copied columns cannot leave template ids on the new path.
						FillNodeWithNonSystemProps(row, wfPathType, PathRel);

						// template source and relations are different entities instances, and we need new referred IDs
						if (!string.IsNullOrEmpty(templateSourceActivityId))
							XML.SetItemProperty(PathRel, "source_id", activities[templateSourceActivityId].GetAttribute("id"));
						if (!string.IsNullOrEmpty(templateRelatedActivityId))
							XML.SetItemProperty(PathRel, "related_id", activities[templateRelatedActivityId].GetAttribute("id"));
						// Every new path starts neither complete nor disabled, whatever the
						// template row holds.
						XML.SetItemProperty(PathRel, "is_complete", "0");
						XML.SetItemProperty(PathRel, "is_disabled", "0");

						// to copy preconditions and postconditions, we need reference to original step element, to get new IDs.
						idBind.Add(templatePathId, PathRel);

						row.MoveNext();
					}

					// Pre- and post-conditions are attached to the new paths through idBind, which
					// maps each template path id to its new path element.
					CopyRelationshipsFromTemplate(idBind, preconditionTemplateType, "Workflow Process Path Pre", "");
					CopyRelationshipsFromTemplate(idBind, postconditionTemplateType, "Workflow Process Path Post", "");
				}
			}

			// Map-level variables become process variables through the single-source overload
			// keyed by the map id.
			CopyRelationshipsFromTemplate(process, wfMapId, wfMapVariableType, "Workflow Process Variable", "");


			// build the complete data object to be created by the AddItemInternal call
			XmlDocument itDom = XML.CreateNewXMLDocument(process.OuterXml);

			// AddItemImpl receives a fresh document holding only the process XML and writes its
			// result into responseDom.
			CCO.AddItem.AddItemImpl(itDom, responseDom);
			// A fault from the add is left in responseDom without throwing; callers such as
			// StartDefaultWorkflow check HasAnyFault themselves.
			if (XML.HasAnyFault(responseDom))
				return;

			// The marker set here is read by InstantiateWorkflowIfRequired to decide whether to
			// start the process at once.
			CCO.XML.GetNotNullResponseItem(responseDom).SetAttribute("wf_is_default", isDefaultWf);
		}

		/// <summary>
		/// Copies template assignments onto the new activities in sort order, skipping template
		/// rows that have no related identity. A plain identity gives one assignment with the
		/// template sort order. A team identity gives one assignment per matching member of the
		/// item's team: the identity named "Team" matches every member, and any other team identity
		/// matches members whose role equals it.
		/// </summary>
		private void CopyAssignments(Dictionary<string, XmlElement> dictionary, IInnovatorDatabase innovatorDatabase, Cache cache, string teamId)
		{
			ItemTypeInfo AATemplates = cache.GetItemTypeFromCache(CriteriaType.Name, "Activity Template Assignment");
			var sourceIdCrit = new ItemCriteria(CCO.ErrorLookup, "source_id", dictionary.Keys.ToArray());
			var parameters = new InnovatorDBCommandParameterCollection(sourceIdCrit);
			string sqlQuery = @"
SELECT " + AATemplates.GetPropertyNamesForSelectAll(cache) + @"
FROM   [ACTIVITY_TEMPLATE_ASSIGNMENT] 
WHERE  " + sourceIdCrit.SqlClause + @"
       AND [RELATED_ID] IS NOT NULL 
ORDER  BY [SORT_ORDER]";

			// The team's identities are fetched once, before the loop, and reused for every
			// team-based row.
			TeamIdentitiesList teamIdenities = cache.GetTeamIdentitiesFromCache(teamId);

			InnovatorDataSet rs = innovatorDatabase.ExecuteSelectCommand(sqlQuery, parameters);
			// The counter starts at 1 so the first row's sort multiplier is 1; rows are still read
			// through the dataset cursor, not by index.
			for (int i = 1; i <= rs.RowsNumber; i++)
			{
				// A null sort_order becomes 0, so team assignments from that row get sort orders
				// 0, 128, 256 and so on from the member index alone.
				int sort = Aras.VisualBasic.CompilerServices.Conversions.ToInteger(rs["sort_order", 0]);
				var related_id = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["related_id", null]);
				var newActivity = dictionary[Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["source_id"])];
				var idInfo = cache.GetIdentityInfoFromCache(CriteriaType.Id, related_id);
				if (idInfo.IsTeam)
				{
					bool idIsTeamAll = idInfo.Name == "Team";
					for (int j = 0; j <= teamIdenities.Count - 1; j++)
					{
						TeamIdentityInfo one = teamIdenities[j];
						if (idIsTeamAll || one.Team_role == related_id)
							CreateNewActivityAssignment(newActivity, one.Related_id, i * sort + j * 128, rs);
					}
				}
				else
				{
					CreateNewActivityAssignment(newActivity, related_id, sort, rs);
				}
				rs.MoveNext();
			}
		}

		/// <summary>
		/// Adds one Activity Assignment relationship under activity for relatedId. It sets enabled
		/// and sort order first, then copies the template row's non-system columns on top.
		/// </summary>
		private void CreateNewActivityAssignment(XmlElement activity, string relatedId, int sortOrder, InnovatorDataSet rs)
		{
			var dummy = XML.CreateNewXMLDocument();
			ItemTypeInfo AssignmentType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Activity Assignment");
			// The relationship is built against a scratch document and attached under activity,
			// which belongs to the process document.
			var newAssignment = CCO.XML.CreateNewRelationship("Activity Assignment", activity, relatedId, dummy);
			XML.SetItemProperty(newAssignment, "is_disabled", "0");
			XML.SetItemProperty(newAssignment, "sort_order", Aras.VisualBasic.CompilerServices.Conversions.ToString(sortOrder));
			// rs must still be on the template row being copied; the caller advances it only after
			// every assignment for that row is created.
			FillNodeWithNonSystemProps(rs, AssignmentType, newAssignment);
		}

		/// <summary>
		/// Checks whether some parts of workflow map are corrupted or not. 
		/// </summary>
		/// <remarks>
		/// There is also an checking for start and end activity presence <see cref="StartEndActivityPresence"/>	
		///	out example:
		///		<Result><message>Ok.</message></Result>
		/// <br/>
		/// fault examples:
		///		<Result><fault><faultcode>SOAP-ENV:Server</faultcode><faultstring>Aras_GeneralServerFault</faultstring><detail><message>Path has a null name</message></detail></fault></Result>
		///		<Result><fault><faultcode>SOAP-ENV:Server</faultcode><faultstring>Aras_GeneralServerFault</faultstring><detail><message>Not all paths connect activities in the same workflow</message></detail></fault></Result>
		/// </remarks>
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		public void ValidateWorkflowMap(ref XmlDocument itemDom, ref XmlDocument responseDom)
		{
			// The ref parameters are only passed through; validation writes into the given
			// responseDom.
			ValidateWorkflowMapInternal(itemDom, responseDom);
		}

        /// <summary>
        /// <para xml:lang="en">Internal</para> 
        /// <para xml:lang="ru">Внутренний</para>
        /// </summary>
		internal void ValidateWorkflowMapInternal(XmlDocument itemDom, XmlDocument responseDom)
		{
			InnovatorDataSet row = null;
			InnovatorDatabase innovatorDatabase= InnDatabase;

			XmlElement itemNode = CCO.XML.GetNotNullRequestItem(itemDom);

			var pTbl = InnDatabase.GetTableName("WORKFLOW_MAP_PATH");
			var aTbl = InnDatabase.GetTableName("WORKFLOW_MAP_ACTIVITY");

			ItemTypeInfo attachedItemTypeInfo = CCO.Cache.GetItemTypeFromCache(itemNode);

			// A wrong ItemType writes a fault and returns, unlike the later checks, which write
			// the fault and also throw.
			if (!string.Equals(attachedItemTypeInfo.Name, "Workflow Map", StringComparison.Ordinal))
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, 
					CCO.ErrorLookup.Lookup("ValidateWorkflowMap_InternalError"), 
					"Workflow: ValidateWorkflowMap: the ItemType name should be WorkflowMap.");
				return;
			}

			string wfMapId = itemNode.GetAttribute("id");
			string wfMapName = XML.GetNodeElement(itemNode, "name");
			// With neither id nor name the method returns without writing anything to responseDom.
			if (string.IsNullOrEmpty(wfMapId) && string.IsNullOrEmpty(wfMapName))
			{
				return;
			}

			WorkflowMapInfo wfProcessInfo = null;
			// The id is preferred; the name is used only when no id attribute is given.
			if (!string.IsNullOrEmpty(wfMapId))
			{
				wfProcessInfo = CCO.Cache.GetWorkflowMapInfoFromCache(CriteriaType.Id, wfMapId);
			}
			else
			{
				wfProcessInfo = CCO.Cache.GetWorkflowMapInfoFromCache(CriteriaType.Name, wfMapName);
			}

			ActivityTemplateInfo steadtSlaveInfo = null; 
			ActivityTemplateInfo stopSlaveInfo = null;

			var actInfo = wfProcessInfo.GetActivities(CCO);
			// Only the first start and the first end activity found are kept; extra start or end
			// activities are not rejected here.
			for (int i = 0; i <= actInfo.Count - 1; i++)
			{
				ActivityTemplateInfo actTempInfo = actInfo[i];

				if (actTempInfo.IsStart)
				{
					if (steadtSlaveInfo == null)
					{
						steadtSlaveInfo = actTempInfo;
					}
				}
				else if (actTempInfo.IsEnd)
				{
					if (stopSlaveInfo == null)
					{
						stopSlaveInfo = actTempInfo;
					}
				}
			}

			if (steadtSlaveInfo == null || stopSlaveInfo == null)
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, 
					CCO.ErrorLookup.Lookup("StartEndActivityPresence_StartEndNotExist"),
					"Workflow: StartEndActivityPresence: START(END) activity does not exists");

                throw new InnovatorServerException(responseDom);
			}


			// Any path whose source is the start activity passes; where it leads is not checked
			// here.
			string sqlQuery = "SELECT [ID] " +
								"FROM   " + pTbl + "\r\n" +
                                "WHERE  [SOURCE_ID] = @id ";
			InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@id", InnovatorDataType.item_, steadtSlaveInfo.Id);

			row = innovatorDatabase.ExecuteSelectCommand(sqlQuery, parameters);

			if (row.Eof)
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, 
					CCO.ErrorLookup.Lookup("ValidateWorkflowMap_NoPathOutOfStart"),
					"Workflow: ValidateWorkflowMap: Starting path of the activity does not exists");

                throw new InnovatorServerException(responseDom);
			}

			// Checks every activity other than start and end for at least one incoming and one
			// outgoing path, throwing on the first failure.
			CheckEntryExitPathForAllActivities(wfProcessInfo.Id);

			// == check for null path names ==
			sqlQuery = "SELECT DISTINCT [wmp].[NAME] " +
						"FROM   " + pTbl + " AS [wmp] " +
						"WHERE  ( [wmp].[SOURCE_ID] IN (SELECT [ID] " +
										"FROM   [ACTIVITY_TEMPLATE] " +
										"WHERE  [ID] IN (SELECT [RELATED_ID] " +
													"FROM   " + aTbl + "\r\n" +
													"WHERE  [SOURCE_ID] = @id)) " +
							"AND [wmp].[RELATED_ID] IN (SELECT [ID] " +
											"FROM   [ACTIVITY_TEMPLATE] " +
											"WHERE  [ID]IN (SELECT [RELATED_ID] " +
														"FROM   " + aTbl + "\r\n" +
														"WHERE  [SOURCE_ID] = @id)) " +
							"AND [wmp].[NAME] IS NULL ) ";

			parameters.Clear();
			parameters.Add("@id", InnovatorDataType.item_, wfProcessInfo.Id);
			row = innovatorDatabase.ExecuteSelectCommand(sqlQuery, parameters);
			if (!row.Eof)
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault,
					CCO.ErrorLookup.Lookup("ValidateWorkflowMap_PathNameNull"),
					"Workflow: ValidateWorkflowMap: Path has a null name");

                throw new InnovatorServerException(responseDom);
			}

			// == check path connectivity ==
			sqlQuery = "SELECT [SOURCE_ID], " +
								"[RELATED_ID] " +
						"FROM   " + pTbl + "\r\n" +
						"WHERE  ( [SOURCE_ID] IN (SELECT [RELATED_ID] " +
													"FROM   " + aTbl + "\r\n" +
													"WHERE  [SOURCE_ID] = @id) " +
							"OR [RELATED_ID] IN (SELECT [RELATED_ID] " +
												"FROM   " + aTbl + "\r\n" +
												"WHERE  [SOURCE_ID] = @id) ) " +
						"AND ( [SOURCE_ID] NOT IN (SELECT [RELATED_ID] " +
													"FROM   " + aTbl + "\r\n" +
													"WHERE  [SOURCE_ID] = @id) " +
							"OR [RELATED_ID] NOT IN (SELECT [RELATED_ID] " +
													"FROM   " + aTbl + "\r\n" +
													"WHERE  [SOURCE_ID] = @id) ) ";
			parameters.Clear();
			parameters.Add("@id", InnovatorDataType.item_, wfProcessInfo.Id);
			row = innovatorDatabase.ExecuteSelectCommand(sqlQuery, parameters);
			if (!row.Eof)
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault,
					CCO.ErrorLookup.Lookup("ValidateWorkflowMap_InternalErrorCorruptedStruct"),
					"Workflow: ValidateWorkflowMap: Not all paths connect activities in the same workflow");

                throw new InnovatorServerException(responseDom);
			}
            
			CCO.XML.MakeResponseMessage(responseDom, "Ok.");
		}

		/// <summary>
		/// Starts workflow process.
		/// <seealso cref="CloseWorkflow"/>
		/// </summary>
		/// <remarks>
		/// <example>
		/// input:
		///		&lt;Item type="Workflow Process" id="workflow_process_id" action="startWorkflow" /&gt;
		/// </example>
		/// </remarks>
		[SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "start")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#"), SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
		public void StartWorkflow(ref XmlDocument itemDom, ref XmlDocument responseDom)
		{
			StartWorkflowInternal(itemDom, responseDom);
		}

        /// <summary>
        /// <para xml:lang="en">Internal</para> 
        /// <para xml:lang="ru">Внутренний</para>
        /// </summary>
        internal void StartWorkflowInternal(XmlDocument itemDom, XmlDocument responseDom)
		{
			XmlElement itemNode = CCO.XML.GetNotNullRequestItem(itemDom);
			string reqId = CCO.XML.GetNotEmptyId(itemNode);

			WorkflowProcess workflowProcess = WorkflowProcess.CreateByProcessId(CCO, reqId);
			workflowProcess.Start(CCO);
			CCO.XML.MakeResponseMessage(responseDom, "Ok");
		}

		/// <summary>
		/// Closes workflow process.
		/// <seealso cref="StartWorkflow"/>
		/// </summary>
		/// <remarks>
		/// <example>
		/// input:
		///		&lt;Item type="Workflow Process" id="workflow_process_id" action="closeWorkflow" /&gt;
		/// </example>
		/// </remarks>
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		public void CloseWorkflow(ref XmlDocument inDom, ref XmlDocument responseDom)
		{
            CloseWorkflowInternal(inDom, responseDom);
		}

        /// <summary>
        /// <para xml:lang="en">Internal</para> 
        /// <para xml:lang="ru">Внутренний</para>
        /// </summary>
        internal void CloseWorkflowInternal(XmlDocument inDom, XmlDocument responseDom)
		{
            XmlElement itemNode = CCO.XML.GetNotNullRequestItem(inDom);
            string reqId = CCO.XML.GetNotEmptyId(itemNode);

            WorkflowProcess workflowProcess = WorkflowProcess.CreateByProcessId(CCO, reqId);
            // Closing and cancelling share one routine; only the state name passed differs,
            // "Closed" here and "Cancelled" in CancelWorkflowInternal.
            workflowProcess.CloseOrCancelWorkflowProcess(CCO, "Closed");
            CCO.XML.MakeResponseMessage(responseDom, "Ok");
		}

		/// <summary>
		/// Cancels workflow process.
		/// <seealso cref="StartWorkflow"/>
		/// </summary>
		/// <remarks>
		/// <example>
		/// input:
		///		&lt;Item type="Workflow Process" id="workflow_process_id" action="cancelWorkflow" /&gt;
		/// </example>
		/// </remarks>
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "cancel")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		public void cancelWorkflow(ref XmlDocument itemDom, ref XmlDocument responseDom)
		{
			CancelWorkflowInternal(itemDom, responseDom);
		}

        /// <summary>
        /// <para xml:lang="en">Internal</para> 
        /// <para xml:lang="ru">Внутренний</para>
        /// </summary>
        internal void CancelWorkflowInternal(XmlDocument itemDom, XmlDocument responseDom)
		{
            XmlElement itemNode = CCO.XML.GetNotNullRequestItem(itemDom);
            string reqId = CCO.XML.GetNotEmptyId(itemNode);

            WorkflowProcess workflowProcess = WorkflowProcess.CreateByProcessId(CCO, reqId);
            workflowProcess.CloseOrCancelWorkflowProcess(CCO, "Cancelled");
            CCO.XML.MakeResponseMessage(responseDom, "Ok");
		}

		/// <summary>
		/// Reads the creator, owner and manager of one item of the given type. Only the creator is
		/// a user id, so it is converted to that user's alias identity; the owner and manager ids
		/// are returned as stored. The constructor takes them in the order creator, manager, owner.
		/// </summary>
		internal SpecialIdentities GetSpecialIdentitiesId(string typeId, string id)
		{
			ItemTypeInfo itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, typeId);

		    IInnovatorDataSet innovatorDataSet = DB.GetItemInfoFromDatabase(InnDatabase, CCO.ErrorLookup, itemTypeInfo
		                                                                    , new[]
		                                                                        {
		                                                                            "created_by_id", "owned_by_id"
		                                                                            , "managed_by_id"
		                                                                        },
		                                                                    new ItemCriteria(CCO.ErrorLookup, "id", id));

			string creator = Aras.VisualBasic.CompilerServices.Conversions.ToString(innovatorDataSet["created_by_id", ""]);
			string owner = Aras.VisualBasic.CompilerServices.Conversions.ToString(innovatorDataSet["owned_by_id", ""]);
			string manager = Aras.VisualBasic.CompilerServices.Conversions.ToString(innovatorDataSet["managed_by_id", ""]);

			if (!string.IsNullOrEmpty(creator))
			{
				// An empty creator is left empty instead of being sent to the alias lookup.
				creator = GetAliasRelatedId(InnDatabase, CCO.ErrorLookup, CCO.Cache, creator);
			}

			return new SpecialIdentities(creator, manager, owner);
		}

		/// <summary>
		/// Looks up the item that the process is attached to and returns that item's special
		/// identities; only the first link row is used.
		/// </summary>
		internal SpecialIdentities GetSourceItemSpecialIdentities(string processId)
		{
			string Sql = "SELECT TOP 1 source_type, source_id FROM " + InnDatabase.GetTableName("WORKFLOW") +
				"WHERE related_id = @wid";
			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@wid", InnovatorDataType.item_, processId);
			var itemPointerRs = InnDatabase.ExecuteSelectCommand(Sql, parameters);
			// We may compare ItemTypes SpecialIdentities because of source_type is item_type.id.
			return GetSpecialIdentitiesId(
				Aras.VisualBasic.CompilerServices.Conversions.ToString(itemPointerRs["source_type"]),
				Aras.VisualBasic.CompilerServices.Conversions.ToString(itemPointerRs["source_id"]));
		}
		
		/// <summary>
		/// Marks every given process path complete in one UPDATE; an empty array returns at once,
		/// so no clause is built over an empty list.
		/// </summary>
		internal void CompletePaths(string[] pathIds)
		{
			if (pathIds.Length == 0)
				return;

			var sqlIdList = new ItemCriteria(CCO.ErrorLookup, "[ID]", pathIds);
			string Sql = " UPDATE " + InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH") + " SET [is_complete] = @is_complete " +
				" WHERE " + sqlIdList.SqlClause;
			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add(sqlIdList);
			parameters.Add("@is_complete", InnovatorDataType.boolean_, "1");
			InnDatabase.ExecuteSQL(Sql, parameters);
		}

		/// <summary>
		/// Handles the HandleIsAutoActivity.
		/// </summary>
		/// <param name="activity"></param>
		internal void ActivateActivity_HandleIsAutoActivity(WorkflowProcessActivity activity)
		{
            // Arguably, the following line might be considered generic-ish, and might be part of the ActivateActivity() method. But not performing it for
            // clones originally is a cause of problems - see the line omission at the end of ActivateActivity_HandleSubflow().
            activity.Promote(CCO.DB.InnDatabase, CCO.LifeCycle, "Active");

            // The request carries every element EvaluateActivityInternal requires: Tasks and
            // Variables (empty, so their checks pass), Paths, Authentication and Complete set to
            // 1. No ActivityAssignment is needed, because automatic activities skip that lookup.
            string xmlString = "<Item><Activity /><Variables /><Tasks /><Paths /><DelegateTo /><Comments>Auto</Comments><Authentication /><Complete>1</Complete></Item>";
			var tmpOutDom = XML.CreateNewXMLDocument(xmlString);
			// Fills the Activity element, which EvaluateActivityInternal reads as the id of the
			// activity to evaluate.
			XML.SetItemProperty(tmpOutDom.DocumentElement, "Activity", activity.Id);

			var scratch = tmpOutDom.SelectSingleNode("Item/Paths");
			WorkflowProcessPath[] paths = activity.GetOutgoingPaths();
			int length_elements_paths = paths.Length;
            for (int i = 0; i <= length_elements_paths - 1; i++)
			{
				var pathInfo = paths[i];
                // Only default paths are submitted. With none, EvaluateActivityInternal stops at
                // its check that an automatic activity has a default path, before it asks for the
                // path list.
                if (pathInfo.IsDefault)
                {
                    XmlElement ele = XML.AppendNewNode(scratch, "Path");
                    ele.SetAttribute("id", pathInfo.Id);
                	ele.InnerText = pathInfo.Name;
                }
			}

			var tmpItemDom = XML.CreateNewXMLDocument();
			
			// tmpItemDom receives the response, and only its fault state is checked.
			EvaluateActivityInternal(tmpOutDom, tmpItemDom);
			if (XML.HasAnyFault(tmpItemDom))
				throw new InnovatorServerException(tmpItemDom);
		}

		/// <summary>
		/// Handles the HandleSubflow.
		/// </summary>
		/// <param name="activity"></param>
		/// <param name="workflowProcessInfo"></param>
		/// <param name="sourceItName"></param>
		/// <param name="sourceItemId"></param>
		internal void ActivateActivity_HandleSubflow(WorkflowProcessActivity activity, WorkflowProcess workflowProcessInfo,	 string sourceItName, string sourceItemId, string sourceItid)
		{
			if(string.IsNullOrEmpty(activity.Subflow))
			{
				return;
			}
			
			var wfTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Workflow Map");
			// Reading the map row confirms the subflow map exists; its id is then taken from the
			// row instead of from activity.Subflow.
			InnovatorDataSet rsWfmInfo = DB.GetItemInfoFromDatabase(
					InnDatabase, CCO.ErrorLookup, wfTypeInfo, new[] { "id" }, new ItemCriteria(CCO.ErrorLookup, "id", activity.Subflow));

			string wfId = Aras.VisualBasic.CompilerServices.Conversions.ToString(rsWfmInfo["id"]);

			var otherParams = new Dictionary<string, string>();
			// The child is named after its parent process and activity, for example "Change
			// Request: Review", and records the activity as its parent.
			otherParams.Add("NewProcessName", workflowProcessInfo.Name + ": " + activity.Name);
			otherParams.Add("ParentActivity", activity.Id);

			var tmpDom = XML.CreateNewXMLDocument();
			InstantiateWorkflow(wfId, sourceItName, sourceItemId, otherParams, tmpDom);
			if(XML.HasAnyFault(tmpDom))
				throw new InnovatorServerException(tmpDom);

			// The new process id comes from the Workflow Process item in the instantiate response.
			string newWPid = ((XmlElement)tmpDom.SelectSingleNode("//Item[@type='Workflow Process']")).GetAttribute("id");
			XmlDocument itemDom = XML.CreateNewXMLDocument("<Item />");
			var firstItem = itemDom.DocumentElement;
			// The relationship is built under a placeholder root and then replaces it, so the
			// document added next holds only the Workflow relationship linking the source item to
			// the child process.
			firstItem = CCO.XML.CreateNewRelationship("Workflow", firstItem, newWPid, tmpDom);
			XML.SetItemProperty(firstItem, "source_type", sourceItid);
			XML.SetItemProperty(firstItem, "source_id", sourceItemId);
			itemDom.ReplaceChild(firstItem, itemDom.DocumentElement);
			CCO.AddItem.AddItemImpl(itemDom, tmpDom);
			if(XML.HasAnyFault(tmpDom))
				throw new InnovatorServerException(tmpDom);

			// The child is started only after it is linked to the source item; tmpDom is reused as
			// the response for each step and checked after each one.
			itemDom.LoadXml("<Item type='Workflow Process' action='startWorkflow' id='" + newWPid + "'/>");
			StartWorkflowInternal(itemDom, tmpDom);
			if(XML.HasAnyFault(tmpDom))
				throw new InnovatorServerException(tmpDom);

			activity.Promote(CCO.DB.InnDatabase, CCO.LifeCycle, "Active");
		}

	    /// <summary>
	    /// Prepares the assignment rows given in rs for an activity about to be activated. With no
	    /// rows, the activity is escalated to the first identity found along a fallback chain.
	    /// Otherwise, each row marked FOR_ALL_MEMBERS is split into one assignment per member of
	    /// its identity and the group row is disabled; other rows are left unchanged.
	    /// </summary>
	    internal void CreateAssignments(WorkflowProcess workflowProcess, InnovatorDataSet rs, WorkflowProcessActivity activityThatWeWantToActivate)
	    {
	        InnovatorDatabase innDatabase = InnDatabase;

	        // if no assignments are specified, then set escalate to:
	        // activity escalate_to or activity managed by id
	        // or
	        // process escalate_to or process managed by id
	        // or
	        // process creator
	        if (rs.Eof)
	        {
	            string escalateTo = null;

	            if (!string.IsNullOrEmpty(activityThatWeWantToActivate.EscalateTo))
	            {
	                escalateTo = activityThatWeWantToActivate.EscalateTo;
	            }
	            else if (!string.IsNullOrEmpty(activityThatWeWantToActivate.ManagedById))
	            {
	                escalateTo = activityThatWeWantToActivate.ManagedById;
	            }
	            else if (!string.IsNullOrEmpty(workflowProcess.ProcessOwner))
	            {
	                escalateTo = workflowProcess.ProcessOwner;
	            }
	            else
	            {
	                escalateTo = this.GetSpecialIdentitiesId(
	                                     CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Workflow Process").Id
	                                     , workflowProcess.Id).Creator;
	            }

	            // The escalation has no source assignment and uses voting weight "100", so the
	            // single fallback assignee can carry the vote alone.
	            activityThatWeWantToActivate.EscalateActivity
	                (CCO, workflowProcess, null, true, escalateTo, false, "100");

	            return;
	        }

	        for (; !rs.Eof; rs.MoveNext())
	        {
	            // if assignment must be done through all members of appropriate identity
	            if (Aras.VisualBasic.CompilerServices.Conversions.ToBoolean(rs["FOR_ALL_MEMBERS", false]))
	            {
	                string assignmentId = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["id"]);
	                int votingWeight = Aras.VisualBasic.CompilerServices.Conversions.ToInteger(rs["voting_weight"]);

	                // Lists the direct members of the row's identity; the join with IDENTITY only
	                // requires that the identity row exists.
	                string strSQLCommand = " SELECT member.related_id " +
	                                       " FROM " + InnDatabase.GetTableName("MEMBER") + " member, " +
	                                       InnDatabase.GetTableName("IDENTITY") + " ident " +
	                                       " WHERE member.source_id=@id AND ident.id=member.source_id";

	                var parameters = new InnovatorDBCommandParameterCollection();

	                parameters.Add("@id", InnovatorDataType.item_, Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["related_id"]));													
	              	       
	                var memberRs = innDatabase.ExecuteSelectCommand(strSQLCommand, parameters);
	                   
	                // An identity with no members creates nothing, and its group assignment stays
	                // enabled.
	                if (!memberRs.Eof)
	                {
	                    int temp_n = memberRs.RowsNumber;

	                    int perUserWeight = 0;
	                    // Splits the vote weight across members, rounding up. For example, weight
	                    // 100 over 3 members gives 33 with remainder 1, so each gets 34 (102 in
	                    // total); over 4 members each gets 25.
	                    if (votingWeight % temp_n == 0)
	                    {
	                        perUserWeight = Aras.VisualBasic.CompilerServices.Conversions.ToInteger(votingWeight / temp_n);
	                    }
	                    else
	                    {
	                        perUserWeight = Aras.VisualBasic.CompilerServices.Conversions.ToInteger(votingWeight / temp_n) + 1;
	                    }

	                    while (!memberRs.Eof)
	                    {
	                        // Each member assignment keeps the group row's escalate_to, is not
	                        // marked required, and leaves is_disabled unset.
	                        AddActivityAssignment(activityThatWeWantToActivate.Id
	                                              , Aras.VisualBasic.CompilerServices.Conversions.ToString(memberRs["related_id"])
	                                              , Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["escalate_to", ""])
	                                              , Aras.VisualBasic.CompilerServices.Conversions.ToString(perUserWeight), false, null);

	                        memberRs.MoveNext();
	                    }

	                    // Disabling the group row leaves only the per-member rows in the vote
	                    // tally, since GetNotDisabledActivityAssignments reads enabled rows only.
	                    strSQLCommand = " UPDATE " + TableActivityAssignment + " SET [IS_DISABLED] = @is_disabled " +
										" WHERE [ID] = @id ";
	                    parameters.Clear();
	                	parameters.Add("@id", InnovatorDataType.item_, assignmentId);
	                	parameters.Add("@is_disabled", InnovatorDataType.boolean_, "1");

	                    innDatabase.ExecuteSQL(strSQLCommand, parameters);
	                }
	            }
	        }
	    }

        /// <summary>
        /// <para xml:lang="en">Internal</para> 
        /// <para xml:lang="ru">Внутренний</para>
        /// </summary>
        /// <param name="itemDom">
        /// <para xml:lang="en">
        /// <c>itemDom</c> includes &lt;Item type="Activity" id="activity_id" actions="activate" /&gt;
        /// </para>
        /// <para xml:lang="ru">
        /// <c>itemDom</c> содержит &lt;Item type="Activity" id="activity_id" actions="activate" /&gt;
        /// </para>
        /// </param>
		internal void ActivateActivity(XmlDocument itemDom)
		{
            XmlElement itemNode = CCO.XML.GetNotNullRequestItem(itemDom);
			string reqId = CCO.XML.GetNotEmptyId(itemNode);

			WorkflowProcessActivity wfpActivity = new WorkflowProcessActivity(CCO, reqId);
			wfpActivity.Activate(CCO);
		}

		/// <summary>
		/// Runs an email template's substituted query as AML and leaves the result in tmpOutDom.
		/// The operating parameter substitution_error_continue decides what happens on an error:
		/// unless it is exactly "true", the exception goes to the caller; otherwise it is logged
		/// and a debugging Item with an error_message property is written into tmpOutDom instead.
		/// </summary>
		private void ApplyQueryString(string querystring, XmlDocument tmpOutDom, string originalQueryString)
		{
			var tmpDom = CreateXMLDocument();
			
			string errorContinue = Aras.VisualBasic.CompilerServices.Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "substitution_error_continue", "false"));

			try
			{
				// The query text may hold several items, so it is wrapped in one AML root before
				// being applied.
				tmpDom.LoadXml("<AML>" + querystring + "</AML>");
				CCO.Utilities.ApplyAML(tmpDom, tmpOutDom);
				
				if (XML.HasNonZeroFault(tmpOutDom))
				{
					// If this call throws, the catch below handles it like any other exception, so
					// with continue enabled a faulty query also ends up as the debugging item.
					CCO.Utilities.RollbackTransactionsAndThrowException("query_string for email message is incorrect: " + originalQueryString);
				}
			}
			catch (Exception e)
			{
				// The comparison is ordinal, so only the exact lowercase "true" keeps processing
				// going; "True" rethrows.
				if (string.CompareOrdinal(errorContinue, "true") != 0)
					throw;
				
				string exceptionString = Aras.VisualBasic.CompilerServices.Conversions.ToString(ApplyItemProxy.format_iome_exception(e, "WorkFlowEmail", "Kernel", false));
				CCO.Logger.debuglog("WorkFlowEmail", exceptionString);

				// The error item goes under the node returned for tmpOutDom, so later substitution
				// works on the debugging text instead of query results.
				var responseBodyCmn = XML.MakeBordersImplementation(tmpOutDom);
				XmlElement test = tmpOutDom.CreateElement("Item");
				responseBodyCmn.AppendChild(test);
				var responseInnerNode = test;
				XML.SetItemProperty(responseInnerNode, "error_message", 
						"********DEBUGGING INFO ONLY*******\r\nError processing " +
						querystring + "\r\nFrom " +
						originalQueryString + "\r\n****************************************\r\n" + exceptionString);
			}
		}

		/// <summary>
		/// Appends an element named newTagName under emailItem and fills it with the first item
		/// returned by the AML get in query. A non-zero fault rolls back and throws. A fault that
		/// HasAnyFault reports but HasNonZeroFault does not leaves the element empty.
		/// </summary>
		internal void WorkflowEmailPopulateEmailItem1(string query, string newTagName, XmlElement emailItem)
		{
			var tmpInDom = XML.CreateNewXMLDocument();
			var tmpOutDom = XML.CreateNewXMLDocument();

			XmlElement newElement = emailItem.OwnerDocument.CreateElement(newTagName);
			newElement = (XmlElement)emailItem.AppendChild(newElement);

			// query must be a complete AML item, as built by SendWorkflowEmails.
			tmpInDom.LoadXml(query);
			CCO.GetItem.GetItemInternal(tmpInDom, tmpOutDom);
			
			if (XML.HasNonZeroFault(tmpOutDom))
			{
				CCO.Utilities.RollbackTransactionsAndThrowException(XML.GetHumanReadableFaultMessage(tmpOutDom));
			}
			else if (!XML.HasAnyFault(tmpOutDom))
			{
				newElement.AppendChild(newElement.OwnerDocument.ImportNode(CCO.XML.GetNotNullResponseItem(tmpOutDom), true));
			}
		}

		/// <summary> 
		/// Creates email messages for a workflow activity. 
		/// </summary>
		void SendWorkflowEmails(Aras.Workflow.WorkflowProcess workflowProcess, Aras.Workflow.WorkflowEventArgs eventArgs)
		{
            var workflowActivityInfo = eventArgs.Activity;
            var eventType = eventArgs.EventType;
            var currentAssigneeInfo = eventArgs.CurrentAssignment;
            var otherAssigneeInfo = eventArgs.NewAssignment;
            
			string id = workflowActivityInfo.Id;
            
			InnovatorDatabase innDatabase = InnDatabase;

			//
			// Get the emails we're going to process
			//
			string Sql = "SELECT body_plain, " +
			             "       body_html, " +
			             "       query_string, " +
			             "       from_user, " +
			             "       subject, " +
			             "       alternate_identity, " +
			             "       event, " +
			             "       TARGET " +
			             "FROM   " + InnDatabase.GetTableName("ACTIVITY_EMAIL") + " act, " +
			             "       " + InnDatabase.GetTableName("EMAIL_MESSAGE") + " email " +
			             "WHERE  act.source_id = @id " +
			             "       AND act.related_id = email.id " +
			             "       AND event = @name ";

			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@id", InnovatorDataType.item_, id);
			// The template's event column stores the lowercase event string, e.g. "on_remind" for
			// OnRemind.
			parameters.Add("@name", InnovatorDataType.string_, WorkflowEventToString(eventType));
			InnovatorDataSet emailsRS = innDatabase.ExecuteSelectCommand(Sql, parameters);

			// Activities without templates for this event return before any further queries run.
			if (emailsRS.Eof)
			{
				return;
			}

			string fromUser = null;
			string emailIdentityName = null;

			string emailSubject = null;
			string emailBodyPlain = null;
			string emailBodyHtml = null;

			XmlDocument inProcessInfoDom = CreateXMLDocument();
			XmlDocument tmpQueryResultDom = CreateXMLDocument();

			XmlElement inProcessInfo = null; //root element of inProcessInfoDom

			InnovatorDataSet tmpRS = null;

			//
			// get the attached item
			//
			Sql = "SELECT WORK.source_id   AS id, " +
			      "       it.name          AS ItemTypeName, " +
			      "       it.instance_data AS InstanceData " +
			      "FROM   " + InnDatabase.GetTableName("WORKFLOW") + " WORK, " +
			      "       " + InnDatabase.GetTableName("ITEMTYPE") + " it " +
			      "WHERE  WORK.related_id = @id " +
			      "       AND WORK.source_type = it.id ";
			parameters.Clear();
			parameters.Add("@id", InnovatorDataType.item_, workflowProcess.Id);
			tmpRS = innDatabase.ExecuteSelectCommand(Sql, parameters);
			if (!tmpRS.Eof)
			{
                // Read before the loop below moves the cursor, so they come from the first link
                // row.
                string instanceData = Aras.VisualBasic.CompilerServices.Conversions.ToString(tmpRS["InstanceData"]);
				string itemTypeName = Aras.VisualBasic.CompilerServices.Conversions.ToString(tmpRS["ItemTypeName"]);
                // With several linked ids, only the row still marked is_current is kept, so the
                // email describes the current generation.
                if (tmpRS.RowsNumber > 1)
                {
                    string[] ids = new string[tmpRS.RowsNumber];
                    for (int i = 0; i < ids.Length; i++ )
                    {
                        ids[i] = Aras.VisualBasic.CompilerServices.Conversions.ToString(tmpRS["id"]);
                        tmpRS.MoveNext();
                    }

                    var idCriteria = new ItemCriteria(CCO.ErrorLookup, "id", ids);
                    Sql = "SELECT id FROM " + InnDatabase.GetTableName(instanceData) + " WHERE " + idCriteria.SqlClause + " AND is_current='1'"; // for work with versions
                    
					tmpRS = innDatabase.ExecuteSelectCommand(Sql, new InnovatorDBCommandParameterCollection(idCriteria));
                }
				GetSingleItemInternal(itemTypeName, Aras.VisualBasic.CompilerServices.Conversions.ToString(tmpRS["id"]), inProcessInfoDom);
			}
			else
			{
				// A process without an attached item still gets an empty Item, so the properties
				// below have an element to go into.
				inProcessInfoDom.LoadXml("<Item/>");
			}
			inProcessInfo = CCO.XML.GetNotNullResponseItem(inProcessInfoDom);

			XML.SetItemProperty(inProcessInfo, "ActivityId", id);
			XML.SetItemProperty(inProcessInfo, "WorkflowEvent", WorkflowEventToString(eventType));

			// Every event except OnAssign and OnActivate records the current assignment id when
			// one is given.
			switch (eventType)
			{
				case Aras.Workflow.WorkflowEvent.OnAssign:
				case Aras.Workflow.WorkflowEvent.OnActivate:
					break;
				default:
					if(currentAssigneeInfo != null)
						XML.SetItemProperty(inProcessInfo, "AssignmentId", currentAssigneeInfo.Id);
					break;
			}

			// Delegate, escalate and refuse also record the new assignment; these events are
			// expected to carry a NewAssignment.
			switch (eventType)
			{
				case Aras.Workflow.WorkflowEvent.OnDelegate:
				case Aras.Workflow.WorkflowEvent.OnEscalate:
				case Aras.Workflow.WorkflowEvent.OnRefuse:
					XML.SetItemProperty(inProcessInfo, "ToAssignmentId", otherAssigneeInfo.Id);
					break;
			}

			//
			// Get the Activity
			//
			string query = "<Item type='Activity' id='" + id + "' levels='0' />";
			WorkflowEmailPopulateEmailItem1(query, "Activity", inProcessInfo);

			// The process is found through its Workflow Process Activity relationship whose
			// related_id is this activity.
			query = "<Item type='Workflow Process' levels='0'><Relationships><Item type='Workflow Process Activity' action='get' select='id'><related_id condition='eq'>" + id + "</related_id></Item></Relationships></Item>";
			WorkflowEmailPopulateEmailItem1(query, "Workflow", inProcessInfo);

			//
			// Populate emails
			//
			do
			{
				emailSubject = Aras.VisualBasic.CompilerServices.Conversions.ToString(emailsRS["subject", ""]);
				emailBodyPlain = Aras.VisualBasic.CompilerServices.Conversions.ToString(emailsRS["body_plain", ""]);
				emailBodyHtml = Aras.VisualBasic.CompilerServices.Conversions.ToString(emailsRS["body_html", ""]);
				fromUser = Aras.VisualBasic.CompilerServices.Conversions.ToString(emailsRS["from_user", ""]);
				string queryString = Aras.VisualBasic.CompilerServices.Conversions.ToString(emailsRS["query_string", ""]);
				InnovatorDataSet userRow = null;
				parameters.Clear();
				// from_user holds a user id; it is replaced by that user's login_name when found,
				// and the id stays otherwise.
				Sql = "SELECT login_name FROM " + InnDatabase.GetTableName("USER") + " WHERE id=@id";
				parameters.Add("@id", InnovatorDataType.item_, fromUser);
				userRow = innDatabase.ExecuteSelectCommand(Sql, parameters);
				if (!userRow.Eof && !userRow.IsNull("login_name"))
				{
					fromUser = Aras.VisualBasic.CompilerServices.Conversions.ToString(userRow["login_name"]);
				}

				if (!string.IsNullOrEmpty(queryString))
				{
					//substitute the inProcessInfo element in for the [itemNode] element
					inProcessInfoDom.LoadXml("<AML />");
					inProcessInfoDom.DocumentElement.AppendChild(inProcessInfoDom.ImportNode(inProcessInfo, true));

					queryString = CCO.Transformation.Substitution(queryString, true, "AML", inProcessInfoDom.DocumentElement);
				}
				emailIdentityName = null;
				// The substitution context is reset for each template, so one template's query
				// results do not feed the next.
				inProcessInfoDom.LoadXml("<AML />");

				if (!string.IsNullOrEmpty(queryString))
				{
					//this is to apply tmp so we can subsitute it later.
					ApplyQueryString(queryString, tmpQueryResultDom, Aras.VisualBasic.CompilerServices.Conversions.ToString(emailsRS["query_string"]));

					// With a query, bodies and subject are substituted against the query's result
					// items instead of the process context.
					foreach (XmlElement resultItem in tmpQueryResultDom.SelectNodes("//Result/Item"))
					{
						inProcessInfoDom.DocumentElement.AppendChild(inProcessInfoDom.ImportNode(resultItem, true));
					}
				}
				else
				{
					inProcessInfoDom.DocumentElement.AppendChild(inProcessInfoDom.ImportNode(inProcessInfo, true));
				}

				if (!string.IsNullOrEmpty(emailBodyHtml))
				{
					emailBodyHtml = CCO.Transformation.Substitution(emailBodyHtml, true, "AML", inProcessInfoDom.DocumentElement);
				}

				if (!string.IsNullOrEmpty(emailBodyPlain))
				{
					emailBodyPlain = CCO.Transformation.Substitution(emailBodyPlain, true, "AML", inProcessInfoDom.DocumentElement);
				}

				if (!string.IsNullOrEmpty(emailSubject))
				{
					emailSubject = CCO.Transformation.Substitution(emailSubject, true, "AML", inProcessInfoDom.DocumentElement);
				}

				//
				// Get the people to send it to
				//
				parameters.Clear();
				// Reminders always go to the reminded assignment's identity, whatever the
				// template's target, and only while that assignment is enabled.
				if (eventType == Aras.Workflow.WorkflowEvent.OnRemind)
				{
					Sql = "SELECT DISTINCT [i].[name] " +
							"FROM   " + TableActivityAssignment + " AS [a], " +
							"       " + InnDatabase.GetTableName("IDENTITY") + " AS [i] " +
							"WHERE  [a].[id] = @id " +
							"       AND [a].[related_id] = [i].[id] " +
							"       AND [a].[is_disabled] = @is_disabled ";
					parameters.Add("@id", InnovatorDataType.item_, currentAssigneeInfo.Id);
					parameters.Add("@is_disabled", InnovatorDataType.boolean_, "0");
				}
				else
				{
					string target = Aras.VisualBasic.CompilerServices.Conversions.ToString(emailsRS["target"]);
					// Targets are matched by exact ordinal text; any other target value leaves Sql
					// empty, and no email is queued for this template.
					if (string.CompareOrdinal(target, "alternate") == 0)
					{
						Sql = "SELECT [name] FROM " + InnDatabase.GetTableName("IDENTITY") + " WHERE [id]=@id";
						parameters.Add("@id", InnovatorDataType.item_, Aras.VisualBasic.CompilerServices.Conversions.ToString(emailsRS["alternate_identity"]));
					}
					else if (string.CompareOrdinal(target, "all_assignments") == 0)
					{
						Sql = " SELECT DISTINCT [i].[name] " +
							" FROM " + TableActivityAssignment + " AS [a], " + InnDatabase.GetTableName("IDENTITY") + " AS [i] " +
							" WHERE [a].[source_id] = @id AND [a].[related_id]=[i].[id] " +
							" AND [a].[is_disabled] = @is_disabled";
						parameters.Add("@id", InnovatorDataType.item_, id);
						parameters.Add("@is_disabled", InnovatorDataType.boolean_, "0");
					}
					else if (string.CompareOrdinal(target, "open_assignments") == 0)
					{
						Sql = " SELECT DISTINCT [i].[name] " +
							" FROM " + TableActivityAssignment + " AS [a], " + InnDatabase.GetTableName("IDENTITY") + " AS [i] " +
							" WHERE [a].[source_id]=@id AND [a].[related_id]=[i].[id] " +
							"   AND [a].[is_disabled] = @is_disabled AND [a].[closed_on] IS NULL";
						parameters.Add("@id", InnovatorDataType.item_, id);
						parameters.Add("@is_disabled", InnovatorDataType.boolean_, "0");
					}
					else if (string.CompareOrdinal(target, "closed_assignments") == 0)
					{
						Sql = " SELECT DISTINCT [i].[name] " +
							" FROM " + TableActivityAssignment + " AS [a], " + InnDatabase.GetTableName("IDENTITY") + " AS [i] " +
							" WHERE [a].[source_id]=@id AND [a].[related_id]=[i].[id] " +
							"   AND [a].[is_disabled] = @is_disabled AND [a].[closed_on] IS NOT NULL";
						parameters.Add("@id", InnovatorDataType.item_, id);
						parameters.Add("@is_disabled", InnovatorDataType.boolean_, "0");
					}
					else if (string.CompareOrdinal(target, "from_identity") == 0)
					{
						// from_identity is the identity of the assignment that delegated,
						// escalated or refused; for other events there is no such sender.
						switch (eventType)
						{
							case Aras.Workflow.WorkflowEvent.OnDelegate:
							case Aras.Workflow.WorkflowEvent.OnEscalate:
							case Aras.Workflow.WorkflowEvent.OnRefuse:
								Sql = " SELECT [name]  FROM " + InnDatabase.GetTableName("IDENTITY") + 
									" WHERE [id]=(   SELECT [related_id]    FROM " + TableActivityAssignment + 
									"   WHERE [id]=@id)";
								parameters.Add("@id", InnovatorDataType.item_, currentAssigneeInfo.Id);
								break;
							default:
								Sql = "";
								break;
						}
					}
					else if (string.CompareOrdinal(target, "to_identity") == 0)
					{
						// to_identity is the DelegateTo identity for a delegation, and the new
						// assignment's identity for escalation or refusal.
						switch (eventType)
						{
							case Aras.Workflow.WorkflowEvent.OnDelegate:
								Sql = "SELECT [name] FROM " + InnDatabase.GetTableName("IDENTITY") + " WHERE [id]=@id";
								parameters.Add("@id", InnovatorDataType.item_, eventArgs.DelegateTo);
								break;
							case Aras.Workflow.WorkflowEvent.OnEscalate:
							case Aras.Workflow.WorkflowEvent.OnRefuse:
								Sql = " SELECT [name]  FROM " + InnDatabase.GetTableName("IDENTITY") +
									" WHERE [id]=(   SELECT [related_id]    FROM " + TableActivityAssignment +
									"   WHERE [id] = @id)";
								parameters.Add("@id", InnovatorDataType.item_, otherAssigneeInfo.Id);
								break;
							default:
								Sql = "";
								break;
						}
					}
					else
					{
						Sql = "";
					}
				}
				//
				// Add the email template to the NEO and process it
				//
				if (Sql.Length > 0)
				{
					tmpRS = innDatabase.ExecuteSelectCommand(Sql, parameters);
					while (!tmpRS.Eof)
					{
						emailIdentityName = Aras.VisualBasic.CompilerServices.Conversions.ToString(tmpRS["name"]);
						// The identity name and the context item are passed to GetSystemIdentity,
						// and its result becomes the recipient identity name.
						emailIdentityName = Aras.VisualBasic.CompilerServices.Conversions.ToString(CCO.Utilities.GetSystemIdentity(emailIdentityName, inProcessInfo));

						var workflowEmail = new WorkflowEmail();
						workflowEmail.IdentityName = emailIdentityName;
						workflowEmail.Subject = emailSubject;
						workflowEmail.PlainBody = emailBodyPlain;
						workflowEmail.HtmlBody = emailBodyHtml;
						workflowEmail.FromUser = fromUser;

						// Emails are only queued on the current transaction here, not sent.
						CCO.Transaction.AddWorkflowEmail(workflowEmail);
						tmpRS.MoveNext();
					}
				}
				emailsRS.MoveNext();
			} while (!(emailsRS.Eof));
		}
#pragma warning restore 1591

		//Creates new activity assignment
		internal Aras.Workflow.ActivityAssignment AddActivityAssignment(string sourceId, string relatedId, string escalateTo, string votingWeight, bool isRequired, string isDisabled)
		{
			string newAssgnmtId = null;
			// The request is a single add Item; the properties and relationships below are written
			// straight onto its root element.
			XmlDocument tmpDom = XML.CreateNewXMLDocument("<Item type='Activity Assignment' action='add' doGetItem='0' />");
			XmlElement item = tmpDom.DocumentElement;

			if (!string.IsNullOrEmpty(sourceId))
			{
				XML.SetItemProperty(item, "source_id", sourceId);
			}

			if (!string.IsNullOrEmpty(relatedId))
			{
				XML.SetItemProperty(item, "related_id", relatedId);
			}

			if (!string.IsNullOrEmpty(escalateTo))
			{
				XML.SetItemProperty(item, "escalate_to", escalateTo);
			}

			if (!string.IsNullOrEmpty(isDisabled))
			{
				XML.SetItemProperty(item, "is_disabled", isDisabled);
			}

			if (!string.IsNullOrEmpty(votingWeight))
			{
				XML.SetItemProperty(item, "voting_weight", votingWeight);
			}

			// isRequired false leaves is_required unset instead of writing "0".
			if (isRequired)
			{
				XML.SetItemProperty(item, "is_required", "1");
			}

			//tmpDom variable points to the document. item points to the head node i.e. the very first root node in the document.
			CopyRelationshipsFromTemplate(item, sourceId, CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Activity Variable"), "Activity Variable Value", "variable");
			// Same for tasks: one Activity Task Value per Activity Task of the activity, pointing
			// at the task and still uncompleted.
			CopyRelationshipsFromTemplate(item, sourceId, CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Activity Task"), "Activity Task Value", "task");

			XmlElement returnItem = null;
			XmlDocument outAssgnmtDom = XML.CreateNewXMLDocument();
			ApplyItemInternal(tmpDom, outAssgnmtDom);
			// Any fault from the add is thrown, so callers never get an assignment that was not
			// stored.
			if (XML.HasAnyFault(outAssgnmtDom))
				throw new InnovatorServerException(outAssgnmtDom);

			returnItem = CCO.XML.GetNotNullResponseItem(outAssgnmtDom);
			newAssgnmtId = returnItem.GetAttribute("id");

			ActivityAssignment activityAssignment = new ActivityAssignment(InnDatabase, CCO.ErrorLookup, CCO.Cache, newAssgnmtId);
			return activityAssignment;
		}

		/// <summary>
		/// Lets an automatic activity or an assignee within the current user's identities through.
		/// Otherwise it allows the owner of the process's attached item, and throws for anyone else
		/// or when no attached item is found.
		/// </summary>
		private void EvaluateActivity_CheckThatUserInAllowedIdentities(WorkflowProcessActivity currentActivity, WorkflowProcess workflowProcess, string assigneeId)
		{
			InnovatorDatabase innovatorDatabase = InnDatabase;
            XmlDocument responseDom = XML.CreateNewXMLDocument();
			var allowedIdentities = Aras.Server.Security.Permissions.Current.CurrentUserIdentitiesList;
			if (!(currentActivity.IsAuto) && !(allowedIdentities.Contains(assigneeId)))
			{
				string creatorId = null;
				string Sql = " SELECT distinct wfl.source_type itemtypeid, wfl.source_id itemid FROM " + InnDatabase.GetTableName("WORKFLOW") +
					" wfl WHERE (wfl.related_id=@id) ";
				var parameters = new InnovatorDBCommandParameterCollection();
				parameters.Add("@id", InnovatorDataType.item_, workflowProcess.Id);
				InnovatorDataSet innProcessInfo = innovatorDatabase.ExecuteSelectCommand(Sql, parameters);
				if (!innProcessInfo.Eof)
				{
					// The owner is read from the instance table of the ItemType named in the first
					// Workflow link row.
					Sql = " SELECT owned_by_id FROM " +
						InnDatabase.GetTableName(CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, Aras.VisualBasic.CompilerServices.Conversions.ToString(innProcessInfo["itemtypeid"])).Instance_data) +
						" WHERE id=@id";
					parameters.Clear();
					parameters.Add("@id", InnovatorDataType.item_, Aras.VisualBasic.CompilerServices.Conversions.ToString(innProcessInfo["itemid"]));
					innProcessInfo = innovatorDatabase.ExecuteSelectCommand(Sql, parameters);
					// The first column is owned_by_id; a null owner becomes "", which fails the
					// check below.
					creatorId = Aras.VisualBasic.CompilerServices.Conversions.ToString(innProcessInfo[0, ""]);
				}
				else
				{
					XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault,
						CCO.ErrorLookup.Lookup("EvaluateActivity_SourceItemForWorkflowProcessNotFound"));
                    throw new InnovatorServerException(responseDom);
				}

				if (!string.IsNullOrEmpty(creatorId) && allowedIdentities.Contains(creatorId))
				{
					return;
				}

				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault,
						CCO.ErrorLookup.Lookup("EvaluateActivity_UserIsNotFromAllowedIdentity"));
                throw new InnovatorServerException(responseDom);
			}
		}

		/// <summary>
		/// Returns the Task elements of the request after checking that each one belongs to this
		/// activity. The Tasks element is required, but it may be empty.
		/// </summary>
		private XmlNodeList EvaluateActivity_GetTasksFromItem(WorkflowProcessActivity activityInfo, XmlNode item)
		{
			XmlDocument responseDom = XML.CreateNewXMLDocument();

			XmlNode tasks = item.SelectSingleNode("Tasks");
			if (tasks == null)
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("EvaluateActivity_InternalError"),
					"Workflow: EvaluateActivity: SelectSingleNode of Tasks returned Nothing.");
                throw new InnovatorServerException(responseDom);
			}
			XmlNodeList tmpTasks = tasks.SelectNodes("Task");
			if (tmpTasks.Count > 0)
			{
				var taskIds = new List<string>(tmpTasks.Count);
				foreach (XmlElement task in tmpTasks)
				{
					taskIds.Add(task.GetAttribute("id"));
				}
				var taskCriteria = new ItemCriteria(CCO.ErrorLookup, "id", taskIds);
				// A separate parameter name keeps the criteria's parameters apart from @id in the
				// same command.
				taskCriteria.ParamName = "@task_ids";
				string Sql = " SELECT id " +
					" FROM " + InnDatabase.GetTableName("ACTIVITY_TASK") + " WHERE " + taskCriteria.SqlClause + " AND source_id=@id";

				var parameters = new InnovatorDBCommandParameterCollection(taskCriteria);
				parameters.Add("@id", InnovatorDataType.item_, activityInfo.Id);
				InnovatorDataSet rsData = InnDatabase.ExecuteSelectCommand(Sql, parameters);
				if (rsData.Eof)
				{
					XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("EvaluateActivity_FailGetActivityTasks"),
						"Workflow: EvaluateActivity: Specified Tasks are not found for Activity");
                    throw new InnovatorServerException(responseDom);
				}
				// Every submitted task must match one activity task. For example, three Task
				// elements where one id belongs to another activity return two rows, 2 ≠ 3, and
				// the request fails.
				if (rsData.RowsNumber != tmpTasks.Count)
				{
					XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("EvaluateActivity_FailGetActivityTasks"),
						"Workflow: EvaluateActivity: Specified Tasks are not found for Activity");
                    throw new InnovatorServerException(responseDom);
				}
			}
			return tmpTasks;
		}

		/// <summary>
		/// Same checks as for tasks, applied to the Variable elements and the activity's variables.
		/// </summary>
		private XmlNodeList EvaluateActivity_GetVariablesFromItem(WorkflowProcessActivity activityInfo, XmlNode item)
		{
			XmlDocument responseDom = XML.CreateNewXMLDocument();

			XmlNode variables = item.SelectSingleNode("Variables");
			if (variables == null)
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("EvaluateActivity_InternalError"),
					"Workflow: EvaluateActivity: SelectSingleNode of Variables returned Nothing.");
                throw new InnovatorServerException(responseDom);
			}
			XmlNodeList tmpVars = variables.SelectNodes("Variable");
			if (tmpVars.Count > 0)
			{
				var variableIds = new List<string>(tmpVars.Count);
				foreach (XmlElement var in tmpVars)
				{
					variableIds.Add(var.GetAttribute("id"));
				}
				var variableCriteria = new ItemCriteria(CCO.ErrorLookup, "id", variableIds);
				variableCriteria.ParamName = "@variable_ids";
				string Sql = " SELECT id " +
					" FROM " + InnDatabase.GetTableName("ACTIVITY_VARIABLE") + " WHERE " + variableCriteria.SqlClause + " AND source_id=@id";

				var parameters = new InnovatorDBCommandParameterCollection(variableCriteria);
				parameters.Add("@id", InnovatorDataType.item_, activityInfo.Id);
				InnovatorDataSet rsData = InnDatabase.ExecuteSelectCommand(Sql, parameters);
				if (rsData.Eof)
				{
					XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("EvaluateActivity_FailGetActivityVariables"),
						"Workflow: EvaluateAtivity: Specified Variables are not found for Activity");
                    throw new InnovatorServerException(responseDom);
				}
				// A variable id from another activity makes the row count smaller than the element
				// count, so the request is rejected.
				if (rsData.RowsNumber != tmpVars.Count)
				{
					XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("EvaluateActivity_FailGetActivityVariables"),
						"Workflow: EvaluateAtivity: Specified Variables are not found for Activity");
                    throw new InnovatorServerException(responseDom);
				}
			}
			return tmpVars;
		}

		/// <summary>
		/// Returns the assignment named in the request for a manual activity, or null for an
		/// automatic one. The assignment must not be locked by another user, closed or disabled.
		/// </summary>
		private ActivityAssignment GetActivityAssignmentInfo(WorkflowProcessActivity currentActivity, XmlNode item)
		{
			if (currentActivity.IsAuto == true)
			{
				return null;
			}
			XmlDocument responseDom = XML.CreateNewXMLDocument();

			string activityAssignmentID = XML.GetNodeElement(item, "ActivityAssignment");
			if (string.IsNullOrEmpty(activityAssignmentID))
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault,
					CCO.ErrorLookup.Lookup("EvaluateActivity_ActivityAssignmentNotSpecified"),
					"Workflow: EvaluateActivity: The activity is not automatic and has no assignments.");
                throw new InnovatorServerException(responseDom);
			}
			ActivityAssignment activityAssignmentInfo = new ActivityAssignment(InnDatabase, CCO.ErrorLookup, CCO.Cache, activityAssignmentID);
			string someUserId = activityAssignmentInfo.LockedById;
			// An assignment that is unlocked, or locked by the current user, may be evaluated.
			if (!string.IsNullOrEmpty(someUserId) && string.CompareOrdinal(someUserId, GetUserID()) != 0)
			{
				string message = CCO.ErrorLookup.Lookup("EvaluateActivity_AssginmentClaimed");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, message, "Workflow: EvaluateActivity: " + message);
                throw new InnovatorServerException(responseDom);
			}
  			string closedOn = activityAssignmentInfo.ClosedOn;
			if (!string.IsNullOrEmpty(closedOn))
			{
				var message = CCO.ErrorLookup.Lookup("EvaluateActivity_AssignmentClosed");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, message, "Workflow: EvaluateActivity: " + message);
                throw new InnovatorServerException(responseDom);
			}
			if (activityAssignmentInfo.IsDisabled)
			{
				var message = CCO.ErrorLookup.Lookup("EvaluateActivity_AssignmentDisabled");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, message, "Workflow: EvaluateActivity: " + message);
                throw new InnovatorServerException(responseDom);
			}
			return activityAssignmentInfo;
		}

		/// <summary>
		/// Stores submitted variable values and task completions on one assignment's value rows.
		/// Variables are updated by variable id. A task with completed="1" is stamped with the
		/// current user and the database time only if it is not already completed; completed="0"
		/// clears completion. Any other completed value skips the task, including its comments.
		/// </summary>
		private void EvaluateActivity_UpdateTasksAndVariables(XmlNodeList varsList, XmlNodeList tasksList, string assignmentId)
		{
			InnovatorDatabase innovatorDatabase = InnDatabase;
			string updateSql = null;
			var parameters = new InnovatorDBCommandParameterCollection();

			if (varsList.Count > 0)
			{
				updateSql = string.Format(CultureInfo.InvariantCulture, "UPDATE {0} SET [value]=@value WHERE [variable]=@variable AND [source_id]=@source_id",
					InnDatabase.GetTableName("ACTIVITY_VARIABLE_VALUE"));
				foreach (XmlElement variable in varsList)
				{
					parameters.Clear();
					parameters.Add("@value", InnovatorDataType.string_, variable.InnerText);
					parameters.Add("@variable", InnovatorDataType.item_, variable.GetAttribute("id"));
					parameters.Add("@source_id", InnovatorDataType.item_, assignmentId);

					innovatorDatabase.ExecuteSQL(updateSql, parameters);
				}
			}
			if (tasksList.Count > 0)
			{
				string actTaskValueTbl = InnDatabase.GetTableName("ACTIVITY_TASK_VALUE");
				foreach (XmlElement task in tasksList)
				{
					string isCompleted = task.GetAttribute("completed");

					if (string.CompareOrdinal(isCompleted, "1") == 0 || string.CompareOrdinal(isCompleted, "0") == 0)
					{
						parameters.Clear();

						if (string.CompareOrdinal(isCompleted, "1") == 0)
						{
							// completed_on uses the database's own current-time expression, not a
							// parameter.
							updateSql = string.Format(CultureInfo.InvariantCulture, "UPDATE {0} SET completed_by=@completed_by, completed_on={1}, comments=@comments WHERE task=@task AND source_id=@source_id AND completed_by IS NULL",
								actTaskValueTbl, InnDatabase.sqlNow());
							parameters.Add("@completed_by", InnovatorDataType.item_, GetUserID());
						}
						else
						{
							updateSql = string.Format(CultureInfo.InvariantCulture, "UPDATE {0} SET completed_by=NULL, completed_on=NULL, comments=@comments WHERE task=@task AND source_id=@source_id",
								actTaskValueTbl);
						}

						parameters.Add("@comments", InnovatorDataType.text_, task.InnerText);
						parameters.Add("@task", InnovatorDataType.item_, task.GetAttribute("id"));
						parameters.Add("@source_id", InnovatorDataType.item_, assignmentId);

						innovatorDatabase.ExecuteSQL(updateSql, parameters);
					}
				}
			}
		}

		/// <summary>
		/// Returns the Path elements of the request; at least one is required.
		/// </summary>
		private XmlNodeList GetPathsList(XmlNode item)
		{
			XmlNodeList paths = item.SelectNodes("Paths/Path");
			if (paths.Count == 0)
			{
				XmlDocument responseDom = XML.CreateNewXMLDocument();
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, 
					CCO.ErrorLookup.Lookup("EvaluateActivity_PathNotSpecified"),
					"Workflow: EvaluateActivity: At least one path have to be specified");
                throw new InnovatorServerException(responseDom);
			}
			return paths;
		}

		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false), SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		public void EvaluateActivity(ref XmlDocument itemDom, ref XmlDocument responseDom)
		{
			// The ref parameters are only passed through to EvaluateActivityInternal.
			EvaluateActivityInternal(itemDom, responseDom);
		}

#pragma warning disable 1591 // Disable warning about missing comments in public member's xmldoc

		/// <summary>
		/// Makes assigned user complete his job with activity. Activity can be closed and model transit to the other activity partly completed.
		/// </summary>
		/// <remarks>
		/// <para>Input:</para>
		/// <example>
		/// <code>
		/// <b>&lt;Item type="Activity" id="[activity_id]" actions="evaluate"&gt;</b>
		///	<b>    &lt;Activity&gt;\[activity_id]</b>
		///	<b>    &lt;Tasks&gt;</b>
		///	<b>        &lt;Task id="**" completed="1"&gt;</b>
		///	<b>    &lt;/Tasks&gt;</b>
		///	<b>    &lt;Variables&gt;</b>
		///	<b>        &lt;Variable id="**"&gt;true&lt;/Variable&gt;</b>
		///	<b>    &lt;/Variables&gt;</b>
		///	<b>    &lt;Paths&gt;</b>
		///	<b>        &lt;Path id="**"&gt;[PathName]&lt;/Path&gt;</b>
		///	<b>    &lt;/Paths&gt;</b>
		///	<b>    &lt;DelegateTo&gt;**&lt;/DelegateTo&gt;</b>
		///	<b>    &lt;Comments&gt;**&lt;/Comments&gt;</b>
		///	<b>    &lt;Authentication&gt;</b>
		///	<b>        &lt;VotingWeight&gt;100&lt;/VotingWeight&gt;</b>
		///	<b>    &lt;/Authentication&gt;</b>
		///	<b>&lt;/Item&gt;</b>
		/// </code>
		/// </example>
		/// </remarks>
		internal void EvaluateActivityInternal(XmlDocument itemDom, XmlDocument responseDom)
		{
			bool isOverriden = false;
			InnovatorDatabase innovatorDatabase = InnDatabase;
			XmlNodeList paths = null;
			string updateSql = null;
			bool isDelegate = false;
			bool isRefuse = false;
			bool isEscalate = false;
			string delegateTo = "";
			var parameters = new InnovatorDBCommandParameterCollection();

			// The response is set to "Ok" first, so early returns below (a save without
			// completing, or waiting for more votes) still answer "Ok".
			CCO.XML.MakeResponseMessage(responseDom, "Ok");
			XmlElement item = CCO.XML.GetNotNullRequestItem(itemDom);
			string activityId = XML.GetNotEmptyElementValue(item, "Activity");

			WorkflowProcessActivity currentActivity = new WorkflowProcessActivity(CCO, activityId);
			if (!currentActivity.IsActive)
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("EvaluateActivity_ActivityNotActive"),
					"Workflow: EvaluateActivity: Activity must be in active state");
                throw new InnovatorServerException(responseDom);
			}

			// Outgoing paths are read once and reused for matching, the default-path check and the
			// vote tally.
			WorkflowProcessPath[] outgoingPaths = currentActivity.GetOutgoingPaths();

			// if activity is auto then it must have a path which is default
			if (currentActivity.IsAuto)
			{
				// The check runs before the path list is read, so an automatic activity with no
				// default path fails here whatever paths were submitted.
				bool foundAutoPath = false;
				// search any default path
				int length1 = outgoingPaths.Length;
				for (int p = 0; p <= length1 - 1; p++)
				{
					if (outgoingPaths[p].IsDefault)
					{
						foundAutoPath = true;
						break;
					}
				}
				if (!foundAutoPath)
				{
					XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, "Automatic activity does not have default path!");
                    throw new InnovatorServerException(responseDom);
				}
			}
			string assigneeId = "";
			string activityAssignmentId = "";
			// For automatic activities this is null, so assigneeId and activityAssignmentId stay
			// "".
			var activityAssignmentInfo = GetActivityAssignmentInfo(currentActivity, item);
			if (activityAssignmentInfo != null)
			{
				activityAssignmentId = activityAssignmentInfo.Id;
				assigneeId = activityAssignmentInfo.RelatedId;
			}

			string comment = XML.GetNodeElement(item, "Comments");
			if (comment == null)
			{
				comment = "";
			}
			paths = GetPathsList(item);

			var pathIdList = new List<WorkflowProcessPath>(outgoingPaths.Count());
			// Holds the last submitted path text; delegate, refuse and escalate calls use it, and
			// so does the fallback escalation at the end.
			string pathName = "";

			for (int i = 0; i <= paths.Count - 1; i++)
			{
				XmlElement pathElement = (XmlElement)paths[i];
				pathName = pathElement.InnerText;

				// The three flags are set again on each pass; because a special path must be the
				// only path, after the loop they describe that single path.
				isDelegate = string.Equals(pathName, "Delegate", StringComparison.Ordinal);
				isEscalate = string.Equals(pathName, "Escalate", StringComparison.Ordinal);
				isRefuse = string.Equals(pathName, "Refuse", StringComparison.Ordinal);
				if (isDelegate || isRefuse || isEscalate)
				{
					if (paths.Count > 1)
					{
						XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault,
							CCO.ErrorLookup.Lookup("EvaluateActivity_PathNotAlone", pathName));
                        throw new InnovatorServerException(responseDom);
					}
					// Special paths are actions, not graph paths, so they are not matched against
					// outgoing paths.
					continue;
				}

				// find matching path (matching on name or id)
				bool idExists = false;
				
				int length2 = unchecked(outgoingPaths.Length);
				for (int i2 = 0; i2 <= length2 - 1; i2++)
				{
					WorkflowProcessPath pathInfo = outgoingPaths[i2];
					// A submitted path matches by exact id or by name ignoring case, and may match
					// several outgoing paths. For example, <Path>approve</Path> with no id
					// attribute gives "" for the id, so it matches an outgoing path named
					// "Approve" by name only.
					if (string.Equals(pathInfo.Id, pathElement.GetAttribute("id"), StringComparison.Ordinal) || string.Equals(pathInfo.Name, pathElement.InnerText, StringComparison.OrdinalIgnoreCase))
					{
						// isOverriden turns true if any matched path is an override path and then
						// stays true.
						if (!(isOverriden))
						{
							isOverriden = pathInfo.IsOverride;
						}
						if (!(pathIdList.Contains(pathInfo)))
						{
							pathIdList.Add(pathInfo);
						}
						idExists = true;
					}
				}
				if (!idExists)
				{
					XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("EvaluateActivity_PathNotBelongToActivity"));
                    throw new InnovatorServerException(responseDom);
				}
			}

			if (isDelegate)
			{
				delegateTo = XML.GetNotEmptyElementValue(item, "DelegateTo");
			}
			// Tasks and variables are checked before anything is written, so a bad id rejects the
			// whole request.
			XmlNodeList tasksList = EvaluateActivity_GetTasksFromItem(currentActivity, item);
			XmlNodeList varsList = EvaluateActivity_GetVariablesFromItem(currentActivity, item);

			WorkflowProcess workflowProcess = WorkflowProcess.CreateByActivityId(CCO.DB.InnDatabase, CCO.ErrorLookup, activityId);

			var wpProcessValidation = new WorkflowProcessValidation(CCO, workflowProcess);

			// Only the presence of Authentication is required here; its content is not read.
			if (item.SelectSingleNode("Authentication") == null)
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("EvaluateActivity_InternalError"),
						"Workflow: EvaluateActivity: Authentication ID expected");
                throw new InnovatorServerException(responseDom);
			}

			EvaluateActivity_CheckThatUserInAllowedIdentities(currentActivity, workflowProcess, assigneeId);

			// Values are saved before the Complete check, so a save without completing still
			// stores tasks and variables.
			EvaluateActivity_UpdateTasksAndVariables(varsList, tasksList, activityAssignmentId);

			//check stereotype for <Complete>0
			XmlNode tempNode = item.SelectSingleNode("Complete");
			if (tempNode == null)
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("EvaluateActivity_InternalError"),
						"Workflow: EvaluateActivity: Complete value not found");
                throw new InnovatorServerException(responseDom);
			}
			// Complete "0" stores only the comment on the assignment and leaves it open and
			// locked.
			if (string.Equals(tempNode.InnerText, "0", StringComparison.Ordinal))
			{
				updateSql = " UPDATE " + TableActivityAssignment + " SET [comments] = @comments " +
					" WHERE [id] = @id";
				parameters.Clear();
				parameters.Add("@id", InnovatorDataType.item_, activityAssignmentId);
				parameters.Add("@comments", InnovatorDataType.string_, comment);

				innovatorDatabase.ExecuteSQL(updateSql, parameters);

				return;
			}
			else
			{
				// Any Complete value other than "0" releases the assignment's lock before the
				// outcome is applied.
				updateSql = " UPDATE " + TableActivityAssignment + " SET [locked_by_id] = null WHERE id = @id";
				parameters.Clear();
				parameters.Add("@id", InnovatorDataType.item_, activityAssignmentId);

				innovatorDatabase.ExecuteSQL(updateSql, parameters);
			}

			if (isDelegate)
			{
				currentActivity.DelegateActivity(CCO, workflowProcess, activityAssignmentInfo, pathName, assigneeId, delegateTo, comment);
			}
			else if (isRefuse)
			{
				currentActivity.RefuseActivity(CCO, workflowProcess, activityAssignmentInfo, pathName, comment);
			}
			else if (isEscalate)
			{
				currentActivity.EscalateActivity(CCO, workflowProcess, activityAssignmentInfo, pathName, comment);
			}
			else
			{
				// Checks run against this assignment's value rows; the vote event fires only after
				// they pass.
				MakeSureThatAllRequiredTasksAreCompleteAndVariablesHaveValues(currentActivity, activityAssignmentId);
				ExecuteActivityMethodsPromotionsAndSendEmail(workflowProcess, new OnVoteEventArgs(currentActivity, activityAssignmentInfo, pathIdList.ToArray()));

				List<WorkflowProcessPath> defaultPathIdList;

				if (currentActivity.IsAuto)
				{
					// Automatic activities skip the tally and complete on the default paths among
					// those submitted.
					defaultPathIdList = WorkflowProcessPath.FilterDefaultPaths(pathIdList);
					wpProcessValidation.CompleteActivity(currentActivity, activityAssignmentInfo, defaultPathIdList);
				}
				else
				{
					// At least one path matched for a vote, so pathIdList[0] exists; its name is
					// stored on the assignment and counted in the tally below.
					activityAssignmentInfo.Close(InnDatabase, CCO.Variables, pathIdList[0].Name, comment, false);

					// look for overriden path under global path
					// if found, take it, otherwise take global paths

					// if override attribute is set for some path, continue the execution even if some path is not disabled
					// example:
					// 3 approve/reject activities has to be performed by any manager.
					// overriden path "complete activity" is set
					// as soon as one of the managers assignemnt is closed, the overriden path is taken, ignoring other assignments
					if (isOverriden)
					{
						// The first override path, in submission order, completes the activity
						// alone.
						foreach (WorkflowProcessPath pathInfo in pathIdList)
						{
							if (pathInfo.IsOverride)
							{
								wpProcessValidation.CompleteActivity(currentActivity, activityAssignmentInfo, pathInfo);
								return;
							}
						}
					}

					// for the paths that reached the threshold, look that if any have 100%, go no more
					// if there are none at 100%, look at the rest and pick 100% paths
					// if there still no 100% paths, escalate

					// put all assignments votes per path, sum'em up
					short someWeight = 0;

					Dictionary<string, short> htVotes = new Dictionary<string, short>();
					bool someFlag = true;
					ActivityAssignment[] activityAssignmentList = GetNotDisabledActivityAssignments(activityId);
					int requiredDownCount = 0;
	
					if (activityAssignmentList != null)
					{
					    int length2 = activityAssignmentList.Length;
					    for (int i = 0; i <= length2-1; i++)
					    {
					        ActivityAssignment aaActivityAssignment = activityAssignmentList[i];

					        // An open assignment means not all votes are in; an open required
					        // assignment also blocks completion.
					        if (aaActivityAssignment.ClosedOn == null)
					        {
					            someFlag = false;
					            if (aaActivityAssignment.IsRequired)
					            {
					                requiredDownCount++;
					            }
					        }
					        else
					        {
					            // A missing voting_weight counts as 100, a full vote on its own.
					            if (aaActivityAssignment.VotingWeight != null)
					            {
					                someWeight = Aras.VisualBasic.CompilerServices.Conversions.ToShort(aaActivityAssignment.VotingWeight);
					            }
					            else
					            {
					                someWeight = 100;
					            }
					            // Votes are summed per path name stored on each closed assignment.
					            // For example, two closed assignments voting "Approve" with weight
					            // 50 each total 100.
					            if (aaActivityAssignment.Path != null)
					            {
					                var pathName1 = aaActivityAssignment.Path; // closed-on
					                if (!htVotes.ContainsKey(pathName1))
					                {
					                    htVotes[pathName1] = someWeight;
					                }
					                else
					                {
                                        htVotes[pathName1] = Aras.VisualBasic.CompilerServices.Conversions.ToShort(htVotes[pathName1] + someWeight); // add to existing sum of votes
					                }
					            }
					        }
					    }
					}
	

					// make sure that if waitforallvotes is set we dont proceed
					// if some of the assignments are still open
					if (!((!(currentActivity.WaitForAllVotes) || someFlag) && requiredDownCount <= 0))
					{
						return;
					}

					// check which paths reached the minimum weighted vote
					someWeight = 0;
					var wfpPassedPaths = new List<WorkflowProcessPath>();
					// A path passes at a total of 100 or more. Names here match outgoing paths
					// exactly and case-sensitively, unlike the request matching above.
					foreach (var someName in htVotes.Keys)
					{
						someWeight = htVotes[someName];
						if (someWeight >= 100)
						{
							int length3 = unchecked(outgoingPaths.Length);
							for (int i3 = 0; i3 <= length3 - 1; i3++)
							{
								WorkflowProcessPath Wfp = outgoingPaths[i3];
								if (string.Equals(Wfp.Name, someName, StringComparison.Ordinal))
								{
									wfpPassedPaths.Add(Wfp);
								}
							}
						}
					}

					if (wfpPassedPaths.Count > 0)
					{
						wpProcessValidation.CompleteActivity(currentActivity, activityAssignmentInfo, wfpPassedPaths);
						return;
					}
					else
					{
						// With no path at 100 yet and some assignments still open, the activity
						// waits for more votes.
						if (!(someFlag))
						{
							return;
						}

						// All votes are in but no path reached 100, so default outgoing paths are
						// taken; with none, the activity is escalated.
						wfpPassedPaths = WorkflowProcessPath.FilterDefaultPaths(outgoingPaths);
						if (wfpPassedPaths.Count > 0)
						{
							wpProcessValidation.CompleteActivity(currentActivity, activityAssignmentInfo, wfpPassedPaths);
							return;
						}
						else
						{
							currentActivity.EscalateActivity(CCO, workflowProcess, activityAssignmentInfo, pathName, comment);
						}
					}
				}
			}
		}

		/// <summary>
		/// Loads every enabled assignment of the activity, or returns null when there is none;
		/// EvaluateActivityInternal checks for null before tallying.
		/// </summary>
		private ActivityAssignment[] GetNotDisabledActivityAssignments(string activityId)
		{
			string strSQLCommand = "SELECT " + string.Join(", \r\n", ActivityAssignment.PropertiesToSelect) +
				"\r\nFROM   " + TableActivityAssignment +
				"\r\nWHERE  [SOURCE_ID] = @id " +
				"       AND [is_disabled] = @is_disabled ";

			var sqlparameters = new InnovatorDBCommandParameterCollection();
			sqlparameters.Add("@id", InnovatorDataType.item_, activityId);
			sqlparameters.Add("@is_disabled", InnovatorDataType.boolean_, "0");

			InnovatorDataSet rs = InnDatabase.ExecuteSelectCommand(strSQLCommand, sqlparameters);
			if (rs.Eof)
				return null;
			var activityAssignments = new ActivityAssignment[rs.RowsNumber];
			for (int i = 0; i <= rs.RowsNumber - 1; i++)
			{
				activityAssignments[i] = new Aras.Workflow.ActivityAssignment(rs);
				rs.MoveNext();
			}
			return activityAssignments;
		}

		/// <summary>
		/// Throws if any required task is not completed on this assignment, or any required
		/// variable has no value. The variable error lists every offending name, marking hidden
		/// ones, e.g. "Reason, Code(hidden)".
		/// </summary>
		private void MakeSureThatAllRequiredTasksAreCompleteAndVariablesHaveValues(WorkflowProcessActivity currentActivity, string assignmentId)
		{
			InnovatorDatabase innovatorDatabase = InnDatabase;
			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@id", InnovatorDataType.item_, currentActivity.Id);
			parameters.Add("@a_id", InnovatorDataType.item_, assignmentId);
			parameters.Add("@is_required", InnovatorDataType.boolean_, "1");

			// Counts required tasks of this activity whose value row for this assignment has no
			// completer.
			string sql = "SELECT COUNT(*) " +
				"FROM   " + InnDatabase.GetTableName("ACTIVITY_TASK") + " AS [a], " +
				"       " + InnDatabase.GetTableName("ACTIVITY_TASK_VALUE") + " AS [v] " +
				"WHERE  [a].[SOURCE_ID] = @id " +
				"       AND [v].[SOURCE_ID] = @a_id " +
				"       AND [a].[ID] = [v].[TASK] " +
				"       AND [a].[IS_REQUIRED] = @is_required " +
				"       AND [v].[COMPLETED_BY] IS NULL ";

			var responseDom = XML.CreateNewXMLDocument();

			InnovatorDataSet tmpRS = innovatorDatabase.ExecuteSelectCommand(sql, parameters);
			if (Aras.VisualBasic.CompilerServices.Conversions.ToShort(tmpRS[0]) > 0)
			{
				string message = CCO.ErrorLookup.Lookup("EvaluateActivity_RequiredTaskNotCompleted");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, 
					message, "Workflow: EvaluateActivity: " + message);
                throw new InnovatorServerException(responseDom);
			}
			
			// if variable is not required, then still it cannot be null since activity submission must have all variables defined

			sql = "SELECT [a].[NAME], " +
							"[a].[IS_HIDDEN] " +
					"FROM   " + InnDatabase.GetTableName("ACTIVITY_VARIABLE") + " AS [a] " +
					"       INNER JOIN " + InnDatabase.GetTableName("ACTIVITY_VARIABLE_VALUE") + " AS [v] " +
					"         ON [a].[ID] = [v].[VARIABLE] " +
					"WHERE  [a].[SOURCE_ID] = @id " +
					"       AND [v].[SOURCE_ID] = @a_id " +
					"       AND [a].[IS_REQUIRED] = @is_required " +
					"       AND " + InnDatabase.sqlNull() + "([v].[VALUE], ' ') = @value ";

			// Added to the same collection, so @id, @a_id and @is_required from the task query are
			// reused.
			parameters.Add("@value", InnovatorDataType.string_, " ");

			tmpRS = innovatorDatabase.ExecuteSelectCommand(sql, parameters);
			if (tmpRS.RowsNumber > 0)
			{
				string wrongVariableList = "";
				while (!tmpRS.Eof)
				{
					if (!string.IsNullOrEmpty(wrongVariableList))
					{
						wrongVariableList += ", ";
					}
					wrongVariableList += Aras.VisualBasic.CompilerServices.Conversions.ToString(tmpRS[0]);
					if (Aras.VisualBasic.CompilerServices.Conversions.ToBoolean(tmpRS[1, false]))
					{
						wrongVariableList += "(hidden)";
					}
					tmpRS.MoveNext();
				}
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("EvaluateActivity_RequiredVariablesHaveNoValue"),
						"These required variables do not have values: " + wrongVariableList);
                throw new InnovatorServerException(responseDom);
			}
		}
#pragma warning restore 1591 // Restore warning about missing comments in public member's xmldoc

		/// <summary>
		/// <para xml:lang="en">The method is used to reassigns escalated activity to other Identity.</para>
		/// <para xml:lang="ru">Метод используется для назначения эскалированной активности другому пользователю.</para>
		/// </summary>
		/// <param name="itemDom">
        /// <example>
        /// <para xml:lang="en">Input:</para>
        /// <para xml:lang="ru">Входящие параметры:</para>
        /// 	<code>
        /// 	<b>&lt;Item type="Activity Assignment" id="" action="reassignActivity" activityId="" identityId=""&gt;</b>
        /// 	<b>&lt;/Item&gt;</b>
        /// 	</code>
        /// </example>
        /// </param>
		internal void ReassignActivity(XmlDocument itemDom, XmlDocument responseDom)
		{
			string activityId;
			string identityId;
            InnovatorDatabase innovatorDatabase = InnDatabase;

            XmlElement itemNode = CCO.XML.GetNotNullRequestItem(itemDom);

		    activityId = itemNode.GetAttribute("activityId");
		    if (string.IsNullOrEmpty(activityId))
		    {
                XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("ReAssignActivity_FailGetActivity"),
					"Workflow: ReAssignActivity: Activity Id expected");
                throw new InnovatorServerException(responseDom);
		    }
			identityId = itemNode.GetAttribute("identityId");
			if (string.IsNullOrEmpty(identityId))
			{
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("ReAssignActivity_FailGetActivity"),
					"Workflow: ReAssignActivity: Identity Id expected");
                throw new InnovatorServerException(responseDom);
			}

			WorkflowProcessActivity workflowProcessActivity = new WorkflowProcessActivity(CCO, activityId);
			if (string.Equals(workflowProcessActivity.State, "Closed", StringComparison.Ordinal))
			{
				var message = CCO.ErrorLookup.Lookup("ReAssignActivity_CantReAssignClosedActivity");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, message, "Workflow: ReAssignActivity: " + message);
                throw new InnovatorServerException(responseDom);
			}

			string sqlCommand = " UPDATE " + TableActivityAssignment + " SET [related_id] = @related_id " +
				" WHERE [source_id] = @source_id";

			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@source_id", InnovatorDataType.item_, activityId);
			parameters.Add("@related_id", InnovatorDataType.item_, identityId);
			// Only related_id changes; votes, locks and closed dates already on the assignments
			// are kept.
			innovatorDatabase.ExecuteSQL(sqlCommand, parameters);

            CCO.XML.MakeResponseMessage(responseDom, "Ok");
		}

        /// <summary>
        /// <para xml:lang="en">Method returns identities involved in workflow with activities assigned being in Active, Pending or Both states.</para>
        /// <para xml:lang="ru">Метод содержит идентификаторы вовлеченных в рабочий процесс идентификаторов с назначенными отправленными на него задачами, которые находятся в статусе активности, задержки, или обоих статусах вместе взятых.</para>
        /// </summary>
        /// <remarks>
        /// <para xml:lang="en">Input parameters</para>
        /// <para xml:lang="ru">Входящие параметры</para>
        /// </remarks>
        /// <example>
        /// <para xml:lang="en">Input:</para>
        /// <para xml:lang="ru">Входящие параметры:</para>
        /// <code>
        /// <b>&lt;Item type="Identity" id="**" action="GetAssignedActivities"&gt;</b>
        /// <b>  &lt;inBasketViewMode&gt;[Active/Pending/Both]&lt;/inBasketViewMode&gt;</b>
        /// <b>&lt;/Item&gt;</b>
        /// </code>
        /// <para xml:lang="en">Output info returns workflow processes assigns to this identity</para>
        /// <para xml:lang="ru">Выходные данные возвращают рабочие процессы, которые были подготовлены для этого идентификатора</para>
        /// </example>
		public void GetAssignedActivities(XmlDocument inDom, XmlDocument outDom)
		{
            // The public entry uses the full, non-optimized query and response.
            GetAssignedActivities_Internal(inDom, outDom, false);
		}

        /// <summary>
        /// Builds the in-basket list: one Activity element per open assignment that the requested
        /// user can act on. Rows come from active, unlocked processes and from enabled, unclosed
        /// assignments on manual activities, filtered by activity state per view mode. Items whose
        /// attached item is not the current generation are dropped. Activity details come from one
        /// AML get, and each result node gets process and assignment data appended.
        /// </summary>
        internal void GetAssignedActivities_Internal(XmlDocument inDom, XmlDocument outDom, bool optimized)
        {
            var viewNode = inDom.SelectSingleNode("//inBasketViewMode");
            if (viewNode == null)
            {
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault,
                        CCO.ErrorLookup.Lookup("GetAssignedActivities_InternalError"),
                        "Workflow: GetAssignedActivities: inBasketViewMode Tag expected");
                return;
            }
            // The response body is prepared before the mode check, so an unknown or empty mode
            // returns an empty result instead of a fault.
            var newDoc = XML.MakeBordersImplementation(outDom);
            string viewMode = viewNode.InnerText;

            if (string.IsNullOrEmpty(viewMode) || (!string.Equals(viewMode, "Active", StringComparison.Ordinal) && !string.Equals(viewMode, "Pending", StringComparison.Ordinal) && !string.Equals(viewMode, "Both", StringComparison.Ordinal)))
            {
                return;
            }

            string requestedUserID = XML.GetNodeElement(inDom, "userID");
            // Without a userID element the list is built for the current user.
            if (string.IsNullOrEmpty(requestedUserID))
                requestedUserID = CCO.Utilities.GetUserID();

            var innovatorDatabase = InnDatabase;
            string idens_list = Aras.Server.Security.Permissions.GetIdentitiesList(innovatorDatabase, requestedUserID);
            string idens_list_orig = idens_list;
            string sqlQuery = "";
            var parameters = new InnovatorDBCommandParameterCollection();

            parameters.Add("@false", InnovatorDataType.boolean_, "0");
            parameters.Add("@active_state", InnovatorDataType.string_, "Active");
            parameters.Add("@pending_state", InnovatorDataType.string_, "Pending");
            parameters.Add("@fake_id", InnovatorDataType.item_, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX");

            // The call may rewrite both strings; the query uses idens_list_orig in whatever form
            // the call leaves it, and adds idens_list as a parameter only when the call returns
            // true.
            if (innovatorDatabase.IsIdListStandard(ref idens_list, "@idens_list", ref idens_list_orig))
            {
                parameters.Add("@idens_list", InnovatorDataType.text_, idens_list);
            }
            sqlQuery = "\r\nSELECT DISTINCT act.ID                              AS actid, \r\n                act.NAME                            AS actname, \r\n                act_asgn_identity.KEYED_NAME        AS assignee_keyed_name, \r\n                wfl.SOURCE_ID                       AS itemid, \r\n                wfl.SOURCE_TYPE                     AS itemtypeid, \r\n                it.NAME                             AS itemname, \r\n                it.OPEN_ICON                        AS icon, \r\n                wfl_proc.ID                         AS wflid, \r\n                wfl_proc.NAME                       AS wflname, \r\n                act_asgn.ID                         AS assignmentID, \r\n";

            if (!optimized)
            {
                // The non-optimized form also fetches the keyed name of the user locking each
                // assignment.
                sqlQuery += "                it.OPEN_ICON                        AS icon, \r\n                (SELECT keyed_name \r\n                 FROM    " + InnDatabase.GetTableName("USER") + "\r\n                 WHERE  id = act_asgn.locked_by_id) aa_locked_by_kn, \r\n";
            }
            sqlQuery += 
                "                act_asgn.LOCKED_BY_ID               AS aa_locked_by_id \r\nFROM   " + InnDatabase.GetTableName("WORKFLOW") + " wfl \r\n       INNER JOIN " + InnDatabase.GetTableName("WORKFLOW_PROCESS") + " wfl_proc \r\n         ON wfl.RELATED_ID = wfl_proc.ID \r\n       INNER JOIN " + InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") + " wp_act \r\n         ON wfl_proc.ID = wp_act.SOURCE_ID \r\n       INNER JOIN " + InnDatabase.GetTableName("ACTIVITY") + " act \r\n         ON wp_act.RELATED_ID = act.ID \r\n       INNER JOIN " + TableActivityAssignment + " act_asgn \r\n         ON act.ID = act_asgn.SOURCE_ID\r\n       INNER JOIN " + InnDatabase.GetTableName("IDENTITY") + " act_asgn_identity \r\n         ON act_asgn.RELATED_ID = act_asgn_identity.ID\r\n       INNER JOIN " + InnDatabase.GetTableName("ITEMTYPE") + " it \r\n         ON it.id = wfl.source_type \r\nWHERE  ( wfl_proc.state = @active_state \r\n         AND wfl_proc.locked_by_id IS NULL ) \r\n       AND act_asgn.IS_DISABLED = @false \r\n       AND act_asgn.closed_on IS NULL \r\n       AND act.IS_AUTO = @false \r\n       AND (act_asgn.related_id = @fake_id OR act_asgn.related_id IN (" +
                idens_list_orig + "))\r\n";
            if (string.Equals(viewMode, "Active", StringComparison.Ordinal))
            {
                sqlQuery += "       AND act.state = @active_state \r\n";
            }
            else if (string.Equals(viewMode, "Pending", StringComparison.Ordinal))
            {
                sqlQuery += "       AND act.state = @pending_state \r\n";
            }
            else if (string.Equals(viewMode, "Both", StringComparison.Ordinal))
            {
                sqlQuery += "       AND ( act.state = @pending_state \r\n              OR act.state = @active_state ) \r\n";
            }
            sqlQuery += "ORDER  BY itemname, \r\n          itemid, \r\n          actname ";

            var rs = innovatorDatabase.ExecuteSelectCommand(sqlQuery, parameters);
            if (rs.Eof)
                return;

            // rather then first part of SQL, we can optimize a little - and get all items athe same time.
            var itIdList = new Dictionary<string, List<string>>(rs.RowsNumber);
            var actIdList = new List<string>(rs.RowsNumber);
            while (!rs.Eof)
            {
                Utilities.AddValueToListDictionary(itIdList, Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["itemtypeid"]),
                    Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["itemid"])
                );
                actIdList.Add(Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["actid"]));
                rs.MoveNext();
            }

            var itemIdList = new List<string>();
            foreach (var itItm in itIdList)
            {
                var typeId = itItm.Key;
                var itit = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, typeId);
                // For versionable types only ids marked IS_CURRENT are kept; for others every id
                // is kept.
                if (itit.Is_versionable)
                {
                    var crit = new ItemCriteria(CCO.ErrorLookup, "[ID]", itItm.Value);
                    sqlQuery = " SELECT [ID]  FROM " + InnDatabase.GetTableName(itit.Instance_data) + " WHERE [IS_CURRENT] = @is_current AND " + crit.SqlClause;
                    parameters.Clear();
                    parameters.Add(crit);
                    parameters.Add("@is_current", InnovatorDataType.boolean_, 1);
                    var dtRows = innovatorDatabase.ExecuteSelectCommand(sqlQuery, parameters);
                    while (!dtRows.Eof)
                    {
                        itemIdList.Add(Aras.VisualBasic.CompilerServices.Conversions.ToString(dtRows["id"]));
                        dtRows.MoveNext();
                    }
                }
                else
                {
                    itemIdList.AddRange(itItm.Value);
                }
            }

            //
            // get more info about the itemitem
            // get the list of activities we'll be acquiring
            //
            var activityGet = XML.CreateNewXMLDocument();

            var responseDomForGetItemConfig = XML.CreateNewXMLDocument();
	
            if (optimized)
            {
                // The id list is quoted and joined, so ids a and b give idlist "'a','b'".
                activityGet.LoadXml(
                "<Item type='Activity' action='get' select='name,keyed_name,can_delegate,can_refuse,state,message,active_date,label' idlist=\"'" + string.Join("','", actIdList.ToArray()) + "'\" />");
            }
            else
            {
                // The full form also fetches open assignments with their task and variable values,
                // the activity's tasks and variables, and incomplete outgoing paths to activities
                // that are not cloned.
                activityGet.LoadXml(
                "<Item type='Activity' action='get' select='name,keyed_name,can_delegate,can_refuse,state,message,active_date,label' idlist=\"'" + string.Join("','", actIdList.ToArray()) + "'\" orderBy='active_date'>\t\t"
                + "<Relationships>\t\t\t"
                + "<Item type='Activity Assignment' select='comments'>\t\t\t\t<closed_on condition='is null' />\t\t\t\t<Relationships>\t\t\t\t\t"
                + "<Item type='Activity Task Value' select='task,completed_on' />\t\t\t\t\t"
                + "<Item type='Activity Variable Value' select='variable, value' orderBy='sort_order, value' />\t\t\t\t"
                + "</Relationships>\t\t\t</Item>\t\t\t"
                + "<Item type='Activity Task' select='sequence,is_required,description' />\t\t\t"
                + "<Item type='Activity Variable' select='is_hidden,sequence,name,datatype,source,is_required' />\t\t\t"
                + "<Item type='Workflow Process Path' select='name, authentication'>\t\t\t\t<is_complete>0</is_complete>"
                + "\t\t\t\t<related_id>\t\t\t\t\t<Item type='Activity' select='id'>\t\t\t\t\t\t<cloned_as condition='is null'></cloned_as>\t\t\t\t\t</Item>"
                + "\t\t\t\t</related_id>\t\t\t</Item>"
                + "\t\t</Relationships>\t</Item>");
            }

            CCO.GetItem.GetItemConfig(activityGet, responseDomForGetItemConfig);
            if (XML.HasNonZeroFault(responseDomForGetItemConfig))
                throw new InnovatorServerException(responseDomForGetItemConfig);
	
            // Matches the Result's Activity items whether or not the envelope and body carry the
            // SOAP envelope namespace.
            var activityNodes = responseDomForGetItemConfig.SelectNodes("/*[local-name()='Envelope' and " +
                                                                        "(namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and " +
                                                                        "(namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='Activity']");

            var activityNodesMap = new Dictionary<string, XmlNode>(activityNodes.Count);
            for (int i = 0; i <= activityNodes.Count - 1; i++)
            {
                var actItem = (XmlElement)activityNodes[i];
                activityNodesMap[actItem.GetAttribute("id")] = actItem;
            }
            
            // Second pass over the same rows; an activity with several qualifying assignments
            // yields one output node per assignment.
            rs.MoveFirst();
            while (!rs.Eof)
            {
                string actid = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["actid"]);
                string itemIceId = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["itemid"]);
                if (itemIdList.Contains(itemIceId))
                {
                    XmlNode activityNode;
                    // An activity missing from the get response is skipped.
                    activityNodesMap.TryGetValue(actid, out activityNode);
                    if (activityNode != null)
                    {
                        XmlElement newNode = (XmlElement)newDoc.AppendChild(newDoc.OwnerDocument.ImportNode(activityNode, true));

                        XmlElement WorkflowProcessRel = outDom.CreateElement("WorkflowProcess");
                        newNode.AppendChild(WorkflowProcessRel);
                        XmlElement Workflow_Process = outDom.CreateElement("Item");
                        WorkflowProcessRel.AppendChild(Workflow_Process);
                        Workflow_Process.SetAttribute("type", "Workflow Process");
                        Workflow_Process.SetAttribute("id", Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["wflid"]));

                        XML.SetItemProperty(Workflow_Process, "name", Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["wflname"]));
                        XML.SetItemProperty(Workflow_Process, "attached_id", itemIceId);
                        XML.SetItemProperty(Workflow_Process, "attached_type_id", Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["itemtypeid"]));
                        XML.SetItemProperty(Workflow_Process, "attached_type_name", Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["itemname"]));
                        if (!optimized)
                        {
                            // Items with no icon fall back to the default file icon.
                            XML.SetItemProperty(Workflow_Process, "attached_type_icon", Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["icon", "../images/File.svg"]));
                        }
                        XML.SetItemProperty(newNode, "assignee", Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["assignee_keyed_name"]));
                        var assignmentIDNode = XML.SetItemProperty(newNode, "assignmentID", Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["assignmentID"]));

                        assignmentIDNode.SetAttribute("locked_by_id", Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["aa_locked_by_id", string.Empty]));
                        if (!optimized)
                        {
	                        assignmentIDNode.SetAttribute("locked_by_kn", Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["aa_locked_by_kn", string.Empty]));
                        }
                    }
                }
                rs.MoveNext();
            }
        }

        /// <summary>
        /// Finds any activity assignments escalated in a workflow that has not been resolved after certain number of days and escalates it again.
        /// If activity state is "Closed" or activity has not been escalated to more senior identities then nothing is returned.
        /// </summary>
		/// <remarks>
		/// <para>Input:</para>
		/// <example>
		/// <code>
		/// <b>&lt;Item type="Method" method="ExecuteEscalations"&gt;&lt;/Item&gt;</b>
		/// </code>
		/// </example>
		/// <para>Output:</para>
		///	<example>
		///	<code>
		///	<b>&lt;Result&gt;&lt;message&gt;Ok.&lt;/message&gt;&lt;/Result&gt;</b>
		///	</code>
		///	</example>
		/// </remarks>
		[SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "itemDom")]
		public void ExecuteEscalations(XmlDocument itemDom, XmlDocument responseDom)
		{
			var innovatorDatabase = InnDatabase;
			var ActivityTable = innovatorDatabase.GetTableName("ACTIVITY");

			// find all activities which are currently active, timeout duration expired based on the process workflow_map escalation rules
			// and process is active
			var sqlQuery = "\r\nSELECT [a].[id]             AS [aid], \r\n       [a].[escalate_to]    AS [ActivityEscalate], \r\n       " +
				"[aa].[id]            AS [aaid], \r\n       [aa].[voting_weight] AS [AssignmentVotingWeight], \r\n       " +
                "[aa].[escalate_to]   AS [AssignmentEscalate], \r\n       [wp].[id]            AS [processId], \r\n       [wp].[process_owner] AS " +
                "[processOwner], \r\n       [wp].[created_by_id] AS [processCreatedById] \r\nFROM   " + TableActivityAssignment + " AS [aa], \r\n       " + ActivityTable + " AS [a], \r\n       " +
						innovatorDatabase.GetTableName("WORKFLOW_PROCESS") + " AS [wp], \r\n       " +
						innovatorDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") + " AS [wpa] \r\nWHERE  [aa].[source_id] = [a].[id] \r\n       " +
						"AND [aa].[closed_on] IS NULL \r\n       AND [a].[is_escalated] = @false \r\n       AND ( [wpa].[related_id] = [a].[id] " +
						"\r\n             AND [wpa].[source_id] = [wp].[id] \r\n             AND [wp].[state] = @active_state ) \r\n       AND [a].[active_date] " +
						"IS NOT NULL \r\n       AND [a].[state] = @active_state \r\n       AND [aa].[is_disabled] = @false \r\n       AND Datediff(DAY, " +
						"(SELECT VALUE \r\n                          FROM   [innovator].[ConvertToLocal_Table]([a].[active_date], @TZ_NAME)), (SELECT VALUE \r\n " +
						"                                                                             FROM   [innovator].[ConvertToLocal_Table](Getutcdate(), @TZ_NAME))) >= " +
						"Isnull(a.expected_duration, 0) + Isnull(a.timeout_duration, 0) \r\n       AND [wp].[locked_by_id] IS NULL \r\n       " +
                        "AND [wp].[id] = (SELECT [source_id] \r\n                        FROM   " + innovatorDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") +
						" AS [wpa] \r\n                        WHERE  [wpa].[related_id] = [a].[id]) ";
			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@false", InnovatorDataType.boolean_, "0");
			// Day boundaries are taken in the session's time zone, for both the activation time
			// and the current UTC time.
			parameters.Add("@tz_name", InnovatorDataType.string_, I18nSessionContext.Current.GetTimeZone(CCO.Cache));
			parameters.Add("@active_state", InnovatorDataType.string_, "Active");

			InnovatorDataSet rs = innovatorDatabase.ExecuteSelectCommand(sqlQuery, parameters);
			while (!rs.Eof)
			{
				var activityId = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["aid"]);
				var assignmentId = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["aaid"]);
				var votingWeight = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["AssignmentVotingWeight", ""]);

				var updateParameters = new InnovatorDBCommandParameterCollection();

				//We need process object now to support proper operation of RefuseActivity function
				var processId = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["processId"]);
				// Each row loads its own process object for the escalation call.
				var workflowProcessInfo = Aras.Workflow.WorkflowProcess.CreateByProcessId(CCO, processId);

				var processCreatedById = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["processCreatedById"]);
				
				string newEscTo = null;
				// we have to check if assignee esclate to is set if not then activity esclate to otherwise
				// if project owner esclate to is set its the one
				// else we have to use the project developer id and find his alias to esclate to.
				if (!rs.IsNull("AssignmentEscalate"))
				{
					newEscTo = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["AssignmentEscalate"]);
				}
				else if (!rs.IsNull("ActivityEscalate"))
				{
					newEscTo = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["ActivityEscalate"]);
				}
				else if (!rs.IsNull("processOwner"))
				{
					newEscTo = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["processOwner"]);
				}
				else
				{
					newEscTo = GetAliasRelatedId(InnDatabase, CCO.ErrorLookup, CCO.Cache, processCreatedById);
				}

				// escalate the activity assignment to new identity
				try
				{
					Aras.Workflow.WorkflowProcessActivity workflowProcessActivity = new Aras.Workflow.WorkflowProcessActivity(CCO, activityId);
					// The escalated assignment keeps its voting weight, and the two boolean
					// arguments are passed as shown.
					workflowProcessActivity.EscalateActivity(CCO, workflowProcessInfo, 
						new Aras.Workflow.ActivityAssignment(InnDatabase, CCO.ErrorLookup, CCO.Cache, assignmentId), 
						false, newEscTo, true, votingWeight);
				}
				catch (InnovatorServerException) 
				{
				}
				

				// make escalated asassignment disabled so it cannot be escalated multiple times
				sqlQuery = "\r\nUPDATE " + TableActivityAssignment +
					"\r\nSET    [is_disabled] = @true " +
					"\r\nWHERE  [id] = @act_assnmt_id" +
					"\r\nUPDATE [ACTIVITY] " +
					"\r\nSET    [is_escalated] = @true " +
					"\r\nWHERE  [id] = @act_id ";
				updateParameters.Clear();
				updateParameters.Add("@true", InnovatorDataType.boolean_, "1");
				updateParameters.Add("@act_id", InnovatorDataType.item_, activityId);
				updateParameters.Add("@act_assnmt_id", InnovatorDataType.item_, assignmentId);

				innovatorDatabase.ExecuteSQL(sqlQuery, updateParameters);
				rs.MoveNext();
			}
            CCO.XML.MakeResponseMessage(responseDom, "Ok");
		}

#pragma warning restore 1591
		/// <summary>
		/// Finds any activity assignments in a workflow that are approaching thier reminder date, and sends the reminders
		/// </summary>
		/// <remarks>
		/// <para>Input:</para>
		/// <example>
		/// <code>
		/// <b>&lt;Item type="Method" method="ExecuteReminders" /&gt;</b>
		/// </code>
		/// </example>
		/// <para>Output:</para>
		/// <example>
		/// <code>
		/// <b>&lt;Result&gt;&lt;message&gt;Ok.&lt;/message&gt;&lt;/Result&gt;</b>
		/// </code>
		/// </example>
		/// </remarks>
		[SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "itemDom")]
		public void ExecuteReminders(XmlDocument itemDom, XmlDocument responseDom)
		{

			// find all activities which are currently active, reminder count is not zero,
			// reminder interval not zero, reminders sent less than reminders count
			// and process is active, sort by the process
			string sqlQuery = @"
SELECT a.id                           aid, 
       aa.id                          aaid, 
       wp.id                          wpid, 
       a.active_date, 
       aa.is_overdue, 
       {0}(a.expected_duration, 0) expected_duration, 
       {0}(a.reminder_interval, 0) reminder_interval, 
       {0}(a.reminder_count, 0)    reminder_count, 
       {0}(aa.reminders_sent, 0)   reminders_sent 
FROM   {1} aa 
       INNER JOIN {2} a 
         ON aa.[source_id] = a.[ID] 
       INNER JOIN {3} wpa 
         ON wpa.[related_id] = a.[ID] 
       INNER JOIN {4} wp 
         ON wp.[ID] = wpa.[SOURCE_ID] 
WHERE  aa.[closed_on] IS NULL 
       AND aa.[is_disabled] = @is_disabled 
       AND wp.[state] <> @cancelled_state 
       AND a.[active_date] IS NOT NULL 
       AND a.[state] = @state 
       AND a.reminder_count >= aa.reminders_sent 
       ORDER BY wp.locked_by_id";
			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@is_disabled", InnovatorDataType.boolean_, "0");
			parameters.Add("@state", InnovatorDataType.string_, "Active");
			parameters.Add("@cancelled_state", InnovatorDataType.string_, "Cancelled");

            var innovatorDatabase = InnDatabase;
            var sql = string.Format(CultureInfo.InvariantCulture, sqlQuery, innovatorDatabase.sqlNull(),
                TableActivityAssignment,
						innovatorDatabase.GetTableName("ACTIVITY"),
						innovatorDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY"),
						innovatorDatabase.GetTableName("WORKFLOW_PROCESS"));

		    InnovatorDataSet rs = innovatorDatabase.ExecuteSelectCommand(sql, parameters);
			while (!rs.Eof)
			{
				// check here if Date.Today <= also means reminder due date over as well.
				DateTime ActDate = Aras.VisualBasic.CompilerServices.Conversions.ToDate(rs["active_date"]);
				var count = Aras.VisualBasic.CompilerServices.Conversions.ToInteger(rs["reminder_count"]);
				var sent = Aras.VisualBasic.CompilerServices.Conversions.ToInteger(rs["reminders_sent"]);
				var interval = Aras.VisualBasic.CompilerServices.Conversions.ToInteger(rs["reminder_interval"]);
				var expectedDuration = Aras.VisualBasic.CompilerServices.Conversions.ToInteger(rs["expected_duration"]);
				// Reminders are spaced back from the due date. For example, activation on day D
				// with expected 10, interval 2, count 3 and none sent gives 10 − 3×2 = 4, so the
				// first is due from D+4; after it, sent = 1 gives D+6, then D+8.
				double checkValue = expectedDuration - ((count - sent) * interval);
                var reminderDate = Microsoft.VisualBasic.DateAndTime.DateAdd(Microsoft.VisualBasic.DateInterval.Day, checkValue, ActDate);

				var activityId = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["aid"]);
				var currentActivity = new Aras.Workflow.WorkflowProcessActivity(CCO, activityId);
				var assignmentId = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["aaid"]);
				var assignmentInfo = new Aras.Workflow.ActivityAssignment(InnDatabase, CCO.ErrorLookup, CCO.Cache, assignmentId);
				var wpFlowId = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["wpid"]);
				var wpProcessInfo = Aras.Workflow.WorkflowProcess.CreateByProcessId(CCO, wpFlowId);

				// A reminder goes out once the reminder date is today or earlier and fewer than
				// count were sent; the counter only increases after the event has run or its
				// exception was swallowed.
				if (Microsoft.VisualBasic.DateAndTime.DateDiff(Microsoft.VisualBasic.DateInterval.Day, Microsoft.VisualBasic.DateAndTime.Today, reminderDate) <= 0 &&
                    sent < count)
				{
					try
					{
						ExecuteActivityMethodsPromotionsAndSendEmail(
							wpProcessInfo, new Aras.Workflow.OnRemindEventArgs(currentActivity, assignmentInfo));
					}
					catch(InnovatorServerException)
					{
					}
					

					sqlQuery = "\r\nUPDATE " + TableActivityAssignment +
						"\r\nSET    [reminders_sent] = [reminders_sent] + 1 " +
						"\r\nWHERE  id = @id ";
					parameters.Clear();
					parameters.Add("@id", InnovatorDataType.item_, assignmentId);

					innovatorDatabase.ExecuteSQL(sqlQuery, parameters);
				}

				var isOverDue = Aras.VisualBasic.CompilerServices.Conversions.ToBoolean(rs["is_overdue", false]);
				// The due date is activation plus expected duration; it fires only after that day
				// has passed and the assignment is not yet overdue.
				var dueDate = Microsoft.VisualBasic.DateAndTime.DateAdd(Microsoft.VisualBasic.DateInterval.Day, expectedDuration, ActDate);
				if (Microsoft.VisualBasic.DateAndTime.DateDiff(Microsoft.VisualBasic.DateInterval.Day, Microsoft.VisualBasic.DateAndTime.Today, dueDate) < 0 &&
                    !isOverDue)
				{
					// Not guarded like the reminder, so an exception here stops processing of the
					// remaining rows.
					ExecuteActivityMethodsPromotionsAndSendEmail(wpProcessInfo, new Aras.Workflow.OnDueEventArgs(currentActivity, assignmentInfo));

					sqlQuery = " UPDATE " + TableActivityAssignment + " SET [IS_OVERDUE] = @is_overdue " +
						" WHERE [ID] = @id";

					parameters.Clear();
					parameters.Add("@id", InnovatorDataType.item_, assignmentId);
					parameters.Add("@is_overdue", InnovatorDataType.boolean_, "1");

					innovatorDatabase.ExecuteSQL(sqlQuery, parameters);
				}
				rs.MoveNext();
			}
            CCO.XML.MakeResponseMessage(responseDom, "Ok");
		}

		/// <summary>Executes any methods and promotions on the given activity.</summary>
		/// <exception cref="Aras.Server.Core.InnovatorServerException">If activity state is not Active</exception>
		internal void ExecuteActivityMethodsPromotionsAndSendEmail(WorkflowProcess workflowProcess, WorkflowEventArgs workflowEventArgs)
		{
			ExecuteActivityMethodsPromotionsAndSendEmail(workflowProcess, workflowEventArgs, false);
		}

		/// <summary>Executes any methods and promotions on the given activity.</summary>
		/// <exception cref="InnovatorServerException">If activity state is not Active</exception>
		internal void ExecuteActivityMethodsPromotionsAndSendEmail(WorkflowProcess workflowProcess, WorkflowEventArgs workflowEventArgs, bool ignoreActivityState)
		{
			// The order is fixed: activity methods first, then promotions of the attached item,
			// then queued emails.
			workflowEventArgs.Activity.ExecuteActivityMethods(workflowEventArgs);
			ExecuteActivityPromotions(workflowProcess, workflowEventArgs, ignoreActivityState);
			SendWorkflowEmails(workflowProcess, workflowEventArgs);
		}

		/// <summary>Executes any promotions on the given activity.</summary>
		/// <exception cref="InnovatorServerException">If activity state is not Active</exception>
		internal void ExecuteActivityPromotions(WorkflowProcess workflowProcess, WorkflowEventArgs workflowEventArgs, bool ignoreActivityState)
		{
			var activityInfo = workflowEventArgs.Activity;
			var innovatorDatabase = InnDatabase;
			XmlDocument inProcessInfoDoc = XML.CreateNewXMLDocument();

			string nrEscalate = null;

			//
			// check to see if we're really supposed to be be here
			//
			if (!ignoreActivityState && workflowEventArgs.EventType != Aras.Workflow.WorkflowEvent.OnAssign && workflowEventArgs.EventType != Aras.Workflow.WorkflowEvent.OnActivate
				&&
				!(String.Equals(activityInfo.State, "Active", StringComparison.Ordinal)))
			{
				nrEscalate = CCO.ErrorLookup.Lookup("ExecuteActivityMethods_ActivityNotActive");
				XML.SetErrorMessage(inProcessInfoDoc, FaultCodes.Aras_GeneralServerFault, nrEscalate, "Workflow: ExecuteActivityMethods: " + nrEscalate);
                throw new InnovatorServerException(inProcessInfoDoc);
			}
			//
			// Get the promotions on the current activity
			//
			string Sql = @"
SELECT source_id, 
       source_type 
FROM   " + innovatorDatabase.GetTableName("WORKFLOW") + @"
WHERE  [RELATED_ID] = @id";
			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@id", InnovatorDataType.item_, workflowProcess.Id);
			InnovatorDataSet row = innovatorDatabase.ExecuteSelectCommand(Sql, parameters);
			
			if (row.Eof)
				return;

			// The ItemType comes from the first link row and is used for every linked id.
			string instance_type = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["source_type", null]);
			if (string.IsNullOrEmpty(instance_type))
				return;

			ItemTypeInfo itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, instance_type);
			var itemIds = new string[row.RowsNumber];
			// All linked ids are collected so that one query covers every generation linked to the
			// process; is_current keeps only the current one.
			for (int i = 0; i <= row.RowsNumber - 1; i++)
			{
				itemIds[i] = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["source_id", ""]);
				row.MoveNext();
			}

			ItemCriteria itemCriteria = new ItemCriteria(CCO.ErrorLookup, "[instance].id", itemIds);
			itemCriteria.ParamName = "@instance_id";

			string itemTypeTable = innovatorDatabase.GetTableName(itemTypeInfo);
			string activityTransitionTable = innovatorDatabase.GetTableName("ACTIVITY_TRANSITION");
			string LCSTable = innovatorDatabase.GetTableName("LIFE_CYCLE_STATE");
			string lifeCycleTransitionTable = innovatorDatabase.GetTableName("LIFE_CYCLE_TRANSITION");

			Sql = @"SELECT instance.id id, 
       lcs.name    target_state, 
       lct.role    role 
FROM   " + itemTypeTable + @" instance 
       INNER JOIN " + lifeCycleTransitionTable + @" lct 
         ON instance.current_state = lct.from_state 
       INNER JOIN " + activityTransitionTable + @" AT 
         ON AT.related_id = lct.id 
       INNER JOIN " + LCSTable + @" lcs 
         ON lcs.id = lct.to_state 
WHERE  instance.is_current = @is_current 
       AND AT.controlled_itemtype = @type_id 
       AND AT.source_id = @id 
       AND AT.event = @name 
       AND " + itemCriteria.SqlClause;

			parameters.Clear();
			parameters.Add(itemCriteria);
			parameters.Add("@id", InnovatorDataType.item_, activityInfo.Id);
			parameters.Add("@type_id", InnovatorDataType.item_, instance_type);
			parameters.Add("@name", InnovatorDataType.string_, workflowEventArgs.EventName);
			parameters.Add("@is_current", InnovatorDataType.boolean_, "1");
			row = innovatorDatabase.ExecuteSelectCommand(Sql, parameters);
			
			while (!row.Eof)
			{
				string instanceId = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["id"]);
				string promoteOnRole = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["role"]);
				string targetState = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["target_state"]);

				// Each promotion runs with the transition's role granted; the grant is revoked in
				// finally only when GrantIdentity returned true.
				var role = Identity.GetById(promoteOnRole);
				bool grantedRole = false;
				try
				{
				    grantedRole = Aras.Server.Security.Permissions.GrantIdentity(role);
					CCO.LifeCycle.PromoteItem(itemTypeInfo.Name, instanceId, targetState, null);
				}
				finally
				{
                    if (grantedRole)
				        Aras.Server.Security.Permissions.RevokeIdentity(role);
				}
				row.MoveNext();
			}
		}

		/// <summary>
		/// <para xml:lang="en">Internal</para> 
		/// <para xml:lang="ru">Внутренний</para>
		/// </summary>
		internal void FillNodeWithNonSystemProps(InnovatorDataSet rs, ItemTypeInfo itemType, XmlElement node)
		{
			//Call rs.MoveFirst() before use
			if (rs.Eof)
				return;

			for (int i = 0; i <= rs.FieldCount - 1; i++)
			{
				string field_name = rs.GetName(i).ToLower(CultureInfo.InvariantCulture);
				//Do not write system props;
				if (Constants.SystemProperties.IsMatch(field_name) && !string.Equals(field_name, "managed_by_id", StringComparison.Ordinal))
					continue;

				string fieldValue = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs[i, null]);
				if (fieldValue == null)
					continue;

				var pInfo = itemType.GetProperty(CCO.Cache, field_name);
				if (pInfo != null)
				{
					// The third argument is true when the property has no language code.
					pInfo.XmlElement(node, true, string.IsNullOrEmpty(pInfo.Lang_code)).InnerText = fieldValue;
				}
			}
		}

		/// <summary>
		/// <para xml:lang="en">Internal</para> 
		/// <para xml:lang="ru">Внутренний</para>
		/// </summary>
		internal void ValidateVote(XmlDocument itemDom, XmlDocument responseDom)
		{
			string mode = null;
			InnovatorDataSet rs = null;
			string Sql = null;
			InnovatorDatabase innovatorDatabase = null;
			string inPassword = null;
			XmlElement voteItem = null;
			innovatorDatabase = InnDatabase;

			voteItem = CCO.XML.GetNotNullRequestItem(itemDom);
			inPassword = voteItem.GetAttribute("incoming");

			if (string.Compare(inPassword, "", StringComparison.Ordinal) == 0)
			{
				string errorMessage = CCO.ErrorLookup.Lookup("ValidateVote_InternalError");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errorMessage, "Workflow: ValidateVote: 'incoming' attribute expected");
				return;
			}

			mode = voteItem.GetAttribute("mode");

			if (string.IsNullOrEmpty(mode))
			{
				string errorMessage = CCO.ErrorLookup.Lookup("ValidateVote_InternalError");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errorMessage, "Workflow: ValidateVote: 'mode' attribute expected");
				return;
			}

			Sql = "SELECT ";

			// Only the two exact mode values pick a column; any other mode is answered with a
			// fault.
			if (string.Compare(mode, "password", StringComparison.Ordinal) == 0)
			{
				Sql += " [password] ";
			}
			else if (string.Compare(mode, "esignature", StringComparison.Ordinal) == 0)
			{
				Sql += " [esignature] ";
			}
			else
			{
				string errorMessage = CCO.ErrorLookup.Lookup("ValidateVote_InternalError");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errorMessage, "Workflow: ValidateVote: invalid mode: " + mode);
				return;
			}

			Sql += " FROM " + InnDatabase.GetTableName("USER") + " WHERE [id]=@id";
			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@id", InnovatorDataType.item_, GetUserID());
			// The read passes the Md5ReadEnabled access level, as these columns require.
			rs = innovatorDatabase.ExecuteSelectCommand(Sql, parameters, DbAccessSecurityLevel.Md5ReadEnabled);
			if (rs.Eof)
			{
				string errorMessage = CCO.ErrorLookup.Lookup("ValidateVote_InternalError");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errorMessage, "Workflow: ValidateVote: User does not exist in database");
				return;
			}

			if (rs.IsNull(0))
			{
				string errorMessage = CCO.ErrorLookup.Lookup("ValidateVote_InternalError");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errorMessage, "Workflow: ValidateVote: User does not have a " + mode + " in the database");
				return;
			}

			// Both sides are upper-cased before an ordinal compare, so values that differ only in
			// letter case pass.
			if (string.Compare(Aras.VisualBasic.CompilerServices.Conversions.ToString(rs[0]).ToUpperInvariant(),
				inPassword.ToUpperInvariant(), StringComparison.Ordinal) == 0)
			{
				CCO.XML.MakeResponseMessage(responseDom, "pass");
				return;
			}

			CCO.XML.MakeResponseMessage(responseDom, "fail");
		}

#pragma warning restore 1591

		/// <summary>
		/// <para xml:lang="en">Starts workflow using workflow map marked as default for ItemType of specified item.</para> 
		/// <para xml:lang="ru">Запускает рабочий процесс, используя шаблон рабочего процесса, помеченный как умолчание для типа указанного элемента.</para>
		/// <see cref="StartNamedWorkflow"/>
		/// </summary>
		/// <remarks>
		/// <para xml:lang="en">
		/// Input:
		///	<br/>
		///		&lt;Item type="ItemType" id="item_id" action="startDefaultWorkflow"/&gt;
		/// </para>
		/// <para xml:lang="ru">
		/// Входящие параметры:
		///	<br/>
		///		&lt;Item type="ItemType" id="item_id" action="startDefaultWorkflow"/&gt;
		/// </para>
		/// <example>
		/// <para xml:lang="en">Item is a member of document family, itemTypeName = "Native Document"</para> 
		/// <para xml:lang="ru">Item является членом семейства документа, itemTypeName = "Native Document"</para>
		/// </example>
		/// </remarks>
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		internal void StartDefaultWorkflow(ref XmlDocument itemDom, ref XmlDocument responseDom)
		{
            XmlElement itemNode = CCO.XML.GetNotNullRequestItem(itemDom);
            string typeId = CCO.XML.GetNotEmptyId(itemNode);

			ItemTypeInfo defItemTypeInfo = CCO.Cache.GetItemTypeFromCache(itemNode);
		    string typeNm = defItemTypeInfo.Name;
			string wfMapId = CCO.Cache.GetDefaultWorkflowFromCache(defItemTypeInfo.Id);

		    // An ItemType without a default map gets a fault, and nothing is created.
		    if (string.IsNullOrEmpty(wfMapId))
		    {
				string errorMessage = CCO.ErrorLookup.Lookup("StartDefaultWorkflow_FailGetWorkflowMap");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errorMessage, "Workflow: StartDefaultWorkflow: No Default Workflow Map");
		        return;
		    }

		    InstantiateWorkflow(wfMapId, typeNm, typeId, responseDom);
		    if (XML.HasAnyFault(responseDom))
		        return;
		    
			var returnItem = CCO.XML.GetNotNullResponseItem(responseDom);
			// The caller's itemDom is overwritten with the Workflow add request (source item, new
			// process and its type), and the add's result replaces responseDom's content.
			itemDom.LoadXml("<Item type='Workflow' action='add'><source_id>" + typeId + "</source_id><related_id>" +
				returnItem.GetAttribute("id") + "</related_id><source_type>" + defItemTypeInfo.Id + "</source_type></Item>");
			ApplyItemInternal(itemDom, responseDom);
		}

#pragma warning disable 1591 // Disable warning about missing comments in public member's xmldoc

		/// <summary>
		/// Starts workflow using specified workflow map.
		/// </summary>
		/// <remarks>
		/// <para xml:lang="en">
		/// Input:
		///	<br/>
		///		&lt;Item type="ItemType" id="item_id" action="startNamedWorkflow" WorkflowMapId="workflow_map_id"/&gt;
		/// </para>
		/// <para xml:lang="ru">
		/// Входящие параметры:
		///	<br/>
		///		&lt;Item type="ItemType" id="item_id" action="startNamedWorkflow" WorkflowMapId="workflow_map_id"/&gt;
		/// </para>
		/// <example>
		/// <para xml:lang="en">Item is a member of document family, itemTypeName = "Native Document"</para> 
		/// <para xml:lang="ru">Item является членом семейства документа, itemTypeName = "Native Document"</para>
		/// </example>
		/// </remarks>
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		internal void StartNamedWorkflow(ref XmlDocument itemDom, ref XmlDocument responseDom)
		{
			XmlElement itemNode = CCO.XML.GetNotNullRequestItem(itemDom);
			string typeId = CCO.XML.GetNotEmptyId(itemNode);

			ItemTypeInfo defItemTypeInfo = CCO.Cache.GetItemTypeFromCache(itemNode);
			string typeNm = defItemTypeInfo.Name;

			XmlAttribute attr = (XmlAttribute)itemNode.Attributes.GetNamedItem("WorkflowMapId");
			if (attr == null)
			{
				string errorMessage = CCO.ErrorLookup.Lookup("StartNamedWorkflow_InternalError");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, errorMessage, "Workflow: StartNamedWorkflow:  WorkflowMapId expected");
				return;
			}
			string wfMapId = attr.InnerText;

			InstantiateWorkflow(wfMapId, typeNm, typeId, responseDom);
			if (XML.HasAnyFault(responseDom))
				return;

			var returnItem = CCO.XML.GetNotNullResponseItem(responseDom);
			itemDom.LoadXml("<Item type='Workflow' action='add'><source_id>" + typeId + "</source_id><related_id>" +
				returnItem.GetAttribute("id") + "</related_id><source_type>" + defItemTypeInfo.Id + "</source_type></Item>");
			// The response ends up holding the Workflow relationship, whose related_id
			// StartWorkflow(ItemTypeInfo, ...) reads as the process id.
			ApplyItemInternal(itemDom, responseDom);
		}

		/// <summary>
		/// The method is used to get list of activities related to the BP Template.
		/// </summary>
		/// <remarks>
		/// <para xml:lang="en">Input parameters:</para>
		/// <para xml:lang="ru">Входящие параметры:</para>
		///	<example>
		///		<b>&lt;Item pid="workflow_process_id" /&gt;</b>
		///	</example>
		/// </remarks>
		internal void LoadProcessInstance(XmlDocument inDom, XmlDocument outDom)
		{
			XmlElement tmpItem;
			tmpItem = CCO.XML.GetNotNullRequestItem(inDom);
			string pid = tmpItem.GetAttribute("pid");

			if (pid.Length == 0)
			{
				string errorMessage = CCO.ErrorLookup.Lookup("LoadProcessInstance_InternalError");
				XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errorMessage, "Workflow: LoadProcessInstance: Process Id expected");
				return;
			}

			string nodeTbl = InnDatabase.GetTableName("ACTIVITY");
			string wfmActTbl = InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY");
			string path = InnDatabase.GetTableName("WORKFLOW_PROCESS_PATH");

			var innovatorDatabase = InnDatabase;
			// The label column expression depends on the database and the multilingual setup, so
			// it is built here and used in both queries.
			string label = I18NHelper.GetMlPropNm4SqlQuery("label", innovatorDatabase);

			var thestringbldr = new StringBuilder("<Process nodeSize='25' nodeBgColor='#ffffff' nodeNameColor='#0000ff' nodeLabel1Color='#808080' " +
				"nodeLabel2Color='#808080' nodeNameFont='Arial-9' nodeLabel1Font='Arial-9' nodeLabel2Font='Arial-8' " +
				"transitionLineColor='#000000' transitionNameColor='#000000' transitionNameFont='Arial-8'><Menu default='no'/>");

			string sqlQuery = "\r\nSELECT rel.source_id, \r\n       rel.related_id, \r\n       act.id               aid, \r\n       act.state            state, " +
				"\r\n       act.x                x, \r\n       act.y                y, \r\n       act.icon             icon, \r\n       act.MESSAGE          msg, " +
				"\r\n       act.priority         pri, \r\n       act.active_date      a_date, \r\n       act.closed_date      c_date, " +
				"\r\n       act.name             name, \r\n       " +
				label + "  label \r\nFROM   " + wfmActTbl + " rel \r\n       INNER JOIN " + nodeTbl + " act " +
				"\r\n         ON rel.related_id = act.id \r\nWHERE  rel.source_id = @id " +
				"\r\n       AND act.cloned_as IS NULL \r\nORDER  BY act.x, act.y, act.active_date ";

			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@id", InnovatorDataType.item_, pid);
			InnovatorDataSet row = innovatorDatabase.ExecuteSelectCommand(sqlQuery, parameters);
			if (row.Eof)
			{
				thestringbldr = thestringbldr.Append(" </Process>");
				outDom.LoadXml(thestringbldr.ToString());
				return;
			}

			string[] actIdList = new string[row.RowsNumber];
			for (int xidx = 0; xidx <= row.RowsNumber - 1; xidx++)
			{
				var sId = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["aid"]);
				actIdList[xidx] = sId;
				var sState = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["state"]);

				thestringbldr.Append("<Node id='");
				thestringbldr.Append(sId);
				thestringbldr.Append("' name='");
				// Nodes show the label, falling back to the name; missing coordinates default to x
				// 20 and y 10.
				var nodeName = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["label", row["name"]]);
				thestringbldr.Append(CCO.XML.EscapeXmlAttribute(nodeName));
				thestringbldr.Append("' x='");
				thestringbldr.Append(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["x", "20"]));
				thestringbldr.Append("' y='");
				thestringbldr.Append(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["y", "10"]));
				thestringbldr.Append("' imgSrc='");
				thestringbldr.Append(CCO.XML.EscapeXmlAttribute(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["icon", ""])));
				thestringbldr.Append("' bgColor='");
				// Active activities are highlighted, Closed ones are greyed, and every other state
				// uses the plain colors.
				if (string.CompareOrdinal(sState, "Active") == 0)
				{
					thestringbldr.Append("#eeee00' nameColor='#0000fF' label2Color='#0000ff'");
				}
				else if (string.CompareOrdinal(sState, "Closed") == 0)
				{
					thestringbldr.Append("#ffffff' nameColor='#888888'");
				}
				else
				{
					thestringbldr.Append("#ffffff' nameColor='#000000'");
				}
				thestringbldr.Append("><userdata key='id' value='");
				thestringbldr.Append(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["aid"]));
				thestringbldr.Append("'/><userdata key='message' value='");
				thestringbldr.Append(CCO.XML.EscapeXmlAttribute(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["msg", ""])));
				thestringbldr.Append("'/><userdata key='priority' value='");
				thestringbldr.Append(CCO.XML.EscapeXmlAttribute(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["pri", "2"])));
				thestringbldr.Append("'/><userdata key='state' value='");
				thestringbldr.Append(CCO.XML.EscapeXmlAttribute(sState));
				thestringbldr.Append("'/><userdata key='adate' value='");
				thestringbldr.Append(CCO.XML.EscapeXmlAttribute(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["a_date", ""])));
				thestringbldr.Append("'/><userdata key='cdate' value='");
				thestringbldr.Append(CCO.XML.EscapeXmlAttribute(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["c_date", ""])));
				thestringbldr.Append("'/></Node>");
				row.MoveNext();
			}
			// Only paths leaving the activities drawn above are listed, so no transition leaves a
			// node that is missing from the diagram.
			var arc = new ItemCriteria(CCO.ErrorLookup, "wpa.[related_id]", actIdList);
			sqlQuery = @"SELECT PATH.source_id       from_activity, 
       PATH.related_id      to_activity, 
       PATH.id, 
       PATH.x, 
       PATH.y, 
       PATH.segments, 
       PATH.authentication, 
       PATH.name, 
       " + label + @" label 
FROM   " + path + @" PATH 
       INNER JOIN " + wfmActTbl + @" wpa 
         ON wpa.related_id = PATH.source_id 
WHERE  wpa.source_id = @id 
       AND " + arc.SqlClause + @"
ORDER  BY x, 
          y ";
			parameters.Clear();
			parameters.Add(arc);
			parameters.Add("@id", InnovatorDataType.item_, pid);
			row = innovatorDatabase.ExecuteSelectCommand(sqlQuery, parameters);
			// start to concat transitions
			while (!row.Eof)
			{
				thestringbldr.Append("<Transition ");
				thestringbldr.Append("sourceNode='");
				thestringbldr.Append(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["from_activity", ""]));
				thestringbldr.Append("' destinationNode='");
				thestringbldr.Append(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["to_activity", ""]));
				thestringbldr.Append("' name='");
				var transitionName = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["label", row["name", ""]]);
				thestringbldr.Append(CCO.XML.EscapeXmlAttribute(transitionName));
				thestringbldr.Append("' nameX='");
				thestringbldr.Append(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["x", "0"]));
				thestringbldr.Append("' nameY='");
				thestringbldr.Append(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["y", "0"]));
				thestringbldr.Append("'>");
				var sgs = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["segments", ""]);
				// segments holds "x,y" pairs separated by "|"; for example "10,20|30,40" gives two
				// Segment elements, and empty pieces are skipped.
				string[] arsg = sgs.Split(Aras.VisualBasic.CompilerServices.Conversions.ToChar("|"));
				for (int xidx = 0; xidx <= arsg.Length - 1; xidx++)
				{
					if (arsg[xidx].Length > 0)
					{
						string[] sg = arsg[xidx].Split(Aras.VisualBasic.CompilerServices.Conversions.ToChar(","));
						thestringbldr.Append("<Segment x='");
						thestringbldr.Append(sg[0]);
						thestringbldr.Append("' y='");
						thestringbldr.Append(sg[1]);
						thestringbldr.Append("'/>");
					}
				}
				thestringbldr.Append("<userdata key='exitid' value='");
				thestringbldr.Append(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["id"]));
				thestringbldr.Append("'/><userdata key='authentication' value='");
				thestringbldr.Append(CCO.XML.EscapeXmlAttribute(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["authentication", "none"])));
				thestringbldr.Append("'/></Transition>");
				row.MoveNext();
			}
			thestringbldr.Append("</Process>");
			outDom.LoadXml(thestringbldr.ToString());
		}
#pragma warning restore 1591

		/// <summary>
		/// Reads a column for the report, turning NULL into a single space and every apostrophe
		/// into a space; for example "don't" becomes "don t".
		/// </summary>
		private static string GetValueFromRs4BuildProcessReport(ref InnovatorDataSet rs, string columnName)
		{
			string ss = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs[columnName, " "]);
			//Don't try comment this replacement. It breaks the report!
			ss = ss.Replace("'", " ");
			return ss;
		}

		/// <remarks>
		/// <example>
		///	input:
		///		&lt;Result&gt;
		///			&lt;Item id="workflow_process_id" /&gt;
		///		&lt;/Result&gt;
		///	output:
		///		&lt;Result&gt;&lt;html&gt;...&lt;/html&gt;&lt;/Result&gt;
		/// </example>
		///	</remarks>
		public void BuildProcessReport(XmlDocument itemDom, XmlDocument responseDom)
		{
			if(responseDom == null)
			{				
				throw new ArgumentNullException("responseDom");
			}
            XmlElement itemNode = CCO.XML.GetNotNullRequestItem(itemDom);

			//
			// First get the map id from the process
			//
			XmlNode workflowProcessId = itemNode.SelectSingleNode("@id");
			if (workflowProcessId == null)
			{
				string message = CCO.ErrorLookup.Lookup("BuildProcessReport_InternalError");
                XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, message,
                    "Workflow: BuildProcessReport: SelectSingleNode of @id returned Nothing.");
				return;
			}

			//
			// get the process details
			//
			var innovatorDatabase = InnDatabase;
			string Sql = " SELECT active_date, closed_date, state, name, description, created_by_id " +
				" FROM " + InnDatabase.GetTableName("WORKFLOW_PROCESS") + " WHERE id=@id";
			var parameters = new InnovatorDBCommandParameterCollection();
			parameters.Add("@id", InnovatorDataType.item_, workflowProcessId.InnerText);
			InnovatorDataSet row = innovatorDatabase.ExecuteSelectCommand(Sql, parameters);
			if (row.Eof)
			{
				string message = CCO.ErrorLookup.Lookup("BuildProcessReport_InternalError");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, message,
					"Workflow: BuildProcessReport: Process not found");
				return;
			}

			string[] tmpSA = null;
			string creator = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["created_by_id"]);
			string description = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["description", ""]);
			string wpName = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["name", ""]);
			string wpState = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["state", ""]);
			string activeDay = " ";
			string closedDay = " ";

			if (!row.IsNull("active_date"))
			{
				// Only the text before the first space is kept, so a value "D T" shows as "D".
				tmpSA = Microsoft.VisualBasic.Strings.Split(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["active_date"]), " ", -1, Microsoft.VisualBasic.CompareMethod.Binary);
				activeDay = tmpSA[0];
			}

			if (!row.IsNull("closed_date"))
			{
				tmpSA = Microsoft.VisualBasic.Strings.Split(Aras.VisualBasic.CompilerServices.Conversions.ToString(row["closed_date"]), " ", -1, Microsoft.VisualBasic.CompareMethod.Binary);
				closedDay = tmpSA[0];
			}

			// step 3: Get the user's name
			Sql = " SELECT name " +
				" FROM " + InnDatabase.GetTableName("ALIAS") + " a, " +
				InnDatabase.GetTableName("IDENTITY") + " i " +
				" WHERE a.source_id=@id" +
				"    AND a.related_id=i.id";
			parameters.Clear();
			parameters.Add("@id", InnovatorDataType.item_, creator);
			// The creator is a user id, resolved to its identity name through Alias; without an
			// alias the report stops with a fault.
			row = innovatorDatabase.ExecuteSelectCommand(Sql, parameters);
			if (row.Eof)
			{
				string message = CCO.ErrorLookup.Lookup("BuildProcessReport_InternalError");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, message, "Workflow: BuildProcessReport: No Alias for the Creator");
				return;
			}

			string createdByIdentityName = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["name"]);


			//
			// Now build headers for the report
			//
			var thestringbldr = new StringBuilder();
			thestringbldr.Append("<html>");
			thestringbldr.Append("<head><meta http-equiv='Content-Type' content='text/html; charset=utf-8'/>\\n</head>");
			thestringbldr.Append("<body><font style='font-family: Arial, Helvetica, sans-serif; font-size:12pt; font-style: normal; font-weight:bold'>Workflow History Report</font>");
			thestringbldr.Append("<table cellspacing='4' cellpadding='4'><font style='font-family: Arial, Helvetica, sans-serif; font-size:6pt; font-style: normal; font-weight:nromal'>");
			thestringbldr.Append("<tr>");
			thestringbldr.Append("<td>"); thestringbldr.Append(CCO.XML.Escape4XML(wpName)); thestringbldr.Append("</td>");
			thestringbldr.Append("<td>"); thestringbldr.Append(CCO.XML.Escape4XML(description)); thestringbldr.Append("</td>");
			thestringbldr.Append("<td>Current Status is: "); thestringbldr.Append(CCO.XML.Escape4XML(wpState)); thestringbldr.Append("</td>");
			thestringbldr.Append("</tr><tr>");
			thestringbldr.Append("<td>Started By: "); thestringbldr.Append(CCO.XML.Escape4XML(createdByIdentityName)); thestringbldr.Append("</td>");
			thestringbldr.Append("<td>On: "); thestringbldr.Append(CCO.XML.Escape4XML(activeDay)); thestringbldr.Append("</td>");
			thestringbldr.Append("<td>Completed on:</td><td>"); thestringbldr.Append(CCO.XML.Escape4XML(closedDay)); thestringbldr.Append("</td>");
			thestringbldr.Append("</tr>");

			//
			// Close the header and go to "steps"
			//
			thestringbldr.Append("<tr><td colspan='4'><br/><br/><table width='100%'>");
			thestringbldr.Append("<th width='125' align='left'>  Activity </th>");
			thestringbldr.Append("<th width='75'  align='center'>State    </th>");
			thestringbldr.Append("<th width='100' align='center'>Assigned To</th>");
			thestringbldr.Append("<th width='100' align='center'>Completed By</th>");
			thestringbldr.Append("<th width='100' align='center'>How Voted</th>");
			thestringbldr.Append("<th width='150' align='center'>When     </th>");
			thestringbldr.Append("<th align='left'>Comments</th>");

			Sql = "SELECT act.id, act.state, act.name " +
					" FROM " + InnDatabase.GetTableName("ACTIVITY") + " act, " +
					InnDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") + " link " +
					" WHERE link.source_id=@id" +
					" AND act.id=link.related_id" +
					"   AND act.state<>@state " +
					" ORDER BY act.state DESC, act.active_date ASC";

			parameters.Clear();
			parameters.Add("@id", InnovatorDataType.item_, workflowProcessId.InnerText);
			parameters.Add("@state", InnovatorDataType.string_, "Pending");
			row = innovatorDatabase.ExecuteSelectCommand(Sql, parameters);
			if (row.Eof)
			{
				string message = CCO.ErrorLookup.Lookup("BuildProcessReport_InternalError");
				XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, message,
					"Workflow: BuildProcessReport: No Activities found");
				return;
			}
			parameters.Clear();
			// One parameter is reused for every per-row query below; its value is swapped before
			// each execution.
			parameters.Add("@id", InnovatorDataType.item_);
			while (!row.Eof)
			{
				string activityName = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["name"]);
				string activityState = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["state"]);

				Sql = " SELECT closed_by, closed_on, comments, path, related_id " +
					" FROM " + TableActivityAssignment + " WHERE source_id = @id";
				parameters[0].Value = Aras.VisualBasic.CompilerServices.Conversions.ToString(row["id"]);
				InnovatorDataSet aaRS = innovatorDatabase.ExecuteSelectCommand(Sql, parameters);
				InnovatorDataSet identityRS = null;
				while (!aaRS.Eof)
				{
					string assigneIdName = " ";
					string assigneName = " ";
					string howVoted = " ";
					string path = GetValueFromRs4BuildProcessReport(ref aaRS, "path");
					string comment = GetValueFromRs4BuildProcessReport(ref aaRS, "comments");

					// look up the assignee name
					if (!aaRS.IsNull("related_id"))
					{
						Sql = "SELECT [name] FROM " + InnDatabase.GetTableName("IDENTITY") + " WHERE [id]=@id";
						parameters[0].Value = Aras.VisualBasic.CompilerServices.Conversions.ToString(aaRS["related_id"]);
						identityRS = innovatorDatabase.ExecuteSelectCommand(Sql, parameters);
						// An identity id with no identity row is shown as the raw id.
						if (identityRS.Eof)
						{
							assigneIdName = Aras.VisualBasic.CompilerServices.Conversions.ToString(aaRS["related_id"]);
						}
						else
						{
							assigneIdName = Aras.VisualBasic.CompilerServices.Conversions.ToString(identityRS["name"]);
						}
					}

					// look up the user who completed the stuff
					if (!aaRS.IsNull("closed_by"))
					{
						// closed_by is a user id, so its name comes through the user's alias
						// identity, or the raw id when there is none.
						Sql = "SELECT name " +
							" FROM " + InnDatabase.GetTableName("ALIAS") + " ali, " +
							InnDatabase.GetTableName("IDENTITY") + " ident " +
							" WHERE ali.source_id=@id" +
							" AND ali.related_id=ident.id";
						parameters[0].Value = Aras.VisualBasic.CompilerServices.Conversions.ToString(aaRS["closed_by"]);
						identityRS = innovatorDatabase.ExecuteSelectCommand(Sql, parameters);
						if (identityRS.Eof)
						{
							assigneName = Aras.VisualBasic.CompilerServices.Conversions.ToString(aaRS["closed_by"]);
						}
						else
						{
							assigneName = Aras.VisualBasic.CompilerServices.Conversions.ToString(identityRS["name"]);
						}
					}

					if (!aaRS.IsNull("closed_on"))
					{
						// The "How Voted" column shows the path text; the day part of closed_on
						// goes in the "When" column.
						tmpSA = Microsoft.VisualBasic.Strings.Split(Aras.VisualBasic.CompilerServices.Conversions.ToString(aaRS["closed_on"]), " ", -1, Microsoft.VisualBasic.CompareMethod.Binary);
						howVoted = tmpSA[0];
					}

					thestringbldr.Append("<tr><font size='1'>");
					thestringbldr.Append("<td align='left'>"); thestringbldr.Append(CCO.XML.Escape4XML(activityName)); thestringbldr.Append("</td>");
					thestringbldr.Append("<td align='center'>"); thestringbldr.Append(CCO.XML.Escape4XML(activityState)); thestringbldr.Append("</td>");
					thestringbldr.Append("<td align='left'>"); thestringbldr.Append(CCO.XML.Escape4XML(assigneIdName)); thestringbldr.Append("</td>");
					thestringbldr.Append("<td align='left'>"); thestringbldr.Append(CCO.XML.Escape4XML(assigneName)); thestringbldr.Append("</td>");
					thestringbldr.Append("<td align='center'>"); thestringbldr.Append(CCO.XML.Escape4XML(path)); thestringbldr.Append("</td>");
					thestringbldr.Append("<td align='center'>"); thestringbldr.Append(CCO.XML.Escape4XML(howVoted)); thestringbldr.Append("</td>");
					thestringbldr.Append("<td align='left'>"); thestringbldr.Append(CCO.XML.Escape4XML(comment)); thestringbldr.Append("</td>");
					thestringbldr.Append("</font></tr>");
					aaRS.MoveNext();
				}
				row.MoveNext();
			}

			//
			// Close everything off and generate the output
			//
			thestringbldr.Append("</table></td></tr>");
			thestringbldr.Append("</font></table></body></html>");

			responseDom.LoadXml(thestringbldr.ToString());
		}

		/// <summary>
		/// Returns the related identity id of the first Alias row whose source is the given user
		/// id.
		/// </summary>
		internal static string GetAliasRelatedId(IInnovatorDatabase connection, IErrorLookup errorLookup, Cache cache, string sourceId)
		{
			ItemTypeInfo itemTypeInfo = cache.GetItemTypeFromCache(CriteriaType.Name, "Alias");

		    InnovatorDataSet innovatorDataSet = DB.GetItemInfoFromDatabase(connection, errorLookup, itemTypeInfo,
		                                                                   new[] {"related_id"},
		                                                                   new ItemCriteria(errorLookup, "source_id",
		                                                                                    sourceId));

			return Aras.VisualBasic.CompilerServices.Conversions.ToString(innovatorDataSet["related_id"]);
		}

		/// <summary>
		/// It will start next available activities.
		/// </summary>
		/// <param name="activityList"></param>
		/// <param name="isAutoFlag"></param>
		internal void ActivateActivities(List<WorkflowProcessActivity> activityList, bool isAutoFlag)
		{
			
			if(activityList != null)
			{
				WorkflowProcessActivity nextActivityInfo = null;
				for (int i2 = 0; i2 <= activityList.Count - 1; i2++)
				{
					nextActivityInfo = activityList[i2];

					if(nextActivityInfo.IsAuto == isAutoFlag)
					{
						if (nextActivityInfo.ClonedAs != null)
						{
							nextActivityInfo.ClonedAs.Activate(CCO);
						}
						else
						{
							nextActivityInfo.Activate(CCO);
						}
					}
				}
			}
		}

		/// <summary>
		/// Gives a new item its ItemType's default workflow. It does nothing without a default map.
		/// Otherwise it instantiates the map, links the process to the item by a Workflow
		/// relationship with sort order 128, and starts the process only if the result's
		/// wf_is_default is "1".
		/// </summary>
		internal void InstantiateWorkflowIfRequired(ItemTypeInfo itemTypeInfo, string itemId)
		{
			string wfId = CCO.Cache.GetDefaultWorkflowFromCache(itemTypeInfo.Id);
			if (string.IsNullOrEmpty(wfId))
				return;

			var outDom = XML.CreateNewXMLDocument();
			CCO.Workflow.InstantiateWorkflow(wfId, itemTypeInfo.Name, itemId, outDom);
			if (XML.HasNonZeroFault(outDom))
				throw new InnovatorServerException(outDom);
			var outItem = CCO.XML.GetNotNullResponseItem(outDom);

			string isDefaultWfCase = outItem.GetAttribute("wf_is_default");
			string itId = outItem.GetAttribute("id");

			//assign workflow to item
			var mainDom = XML.CreateNewXMLDocument("<Item type='" + itemTypeInfo.Name + "' id='" + itemId + "' />");
			var mainItem = mainDom.DocumentElement;
			var responseDom = XML.CreateNewXMLDocument();
			// The relationship goes under mainItem, and the whole item is then copied into mainReq
			// for ApplyItemInternal.
			var workflowRel = CCO.XML.CreateNewRelationship("Workflow", mainItem, itId, outDom);
			XML.SetItemProperty(workflowRel, "source_type", itemTypeInfo.Id);
			XML.SetItemProperty(workflowRel, "sort_order", "128");

			var mainReq = XML.CreateNewXMLDocument();
			mainReq.AppendChild(mainReq.ImportNode(mainItem, true));
			CCO.ApplyItem.ApplyItemInternal(mainReq, responseDom);
			if (XML.HasNonZeroFault(responseDom))
				throw new InnovatorServerException(responseDom);

			if (string.Equals(isDefaultWfCase, "1", StringComparison.Ordinal))
			{
				outDom.LoadXml("<Item type='Workflow Process' id='" + itId + "' />");
				// The start's response document is discarded unchecked.
				CCO.Workflow.StartWorkflowInternal(outDom, XML.CreateNewXMLDocument());
			}
		}

		/// <summary>
		/// For each item id: instantiate and link the named map, read the process id from the
		/// Workflow relationship's related_id, then start that process. A fault on any item throws,
		/// and items already handled stay started.
		/// </summary>
		internal void StartWorkflow(ItemTypeInfo itemTypeInfo, IList<string> idlist, string workflowMapId)
		{
			for (int idqi = 0; idqi <= idlist.Count - 1; idqi++)
			{
				string itemId = idlist[idqi];

				XmlDocument wfInDom = CreateXMLDocument();
				XmlDocument wfResponseDom = CreateXMLDocument();
				wfInDom.LoadXml("<Item type=\"" + itemTypeInfo.Name + "\" id=\"" + itemId + "\" WorkflowMapId=\"" + workflowMapId + "\" />");
				CCO.Workflow.StartNamedWorkflow(ref wfInDom, ref wfResponseDom);
				if (XML.HasAnyFault(wfResponseDom))
					throw new InnovatorServerException(wfResponseDom);

				wfInDom.LoadXml("<Item type=\"Workflow Process\" id=\"" + CCO.XML.GetItemProperty(CCO.XML.GetNotNullResponseItem(wfResponseDom), "related_id") + "\" />");
				XmlDocument tmpResultDom = CreateXMLDocument();
				CCO.Workflow.StartWorkflowInternal(wfInDom, tmpResultDom);
				if (XML.HasAnyFault(tmpResultDom))
					throw new InnovatorServerException(tmpResultDom);
			}
		}
	}
}
