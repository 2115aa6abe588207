/*
 * Wraps one workflow process row read from the database and carries out its state changes.
 * CreateByProcessId and CreateByActivityId both read the same seven columns and hand the result
 * set to the constructor, after which the fields never change. Start requires a Pending, unlocked
 * process, promotes it to Active, then activates its single start activity.
 * CloseOrCancelWorkflowProcess requires an Active, unlocked process, promotes its Active
 * activities to the target state, completes the SubOf activity automatically when one is set, and
 * promotes the process itself last.
 */
using System;
using System.Linq;
using System.Diagnostics;
using System.Xml;
using Aras.Server.Core;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Workflow
{
    internal class WorkflowProcess
    {
        private readonly string _id;
        private readonly string _name;
        private readonly string _subOf;
        private readonly string _lockedById;
        private readonly string _state;
        private readonly string _processOwner;
        private readonly string _createdById;

        #region Properties
        internal string Id { get { return _id; } }

        internal string Name { get { return _name; } }

        internal string ProcessOwner { get { return _processOwner; } }

        internal string CreatedById { get { return _createdById; } }

        internal string LockedById { get { return _lockedById; } }

        internal string State { get { return _state; } }

        internal string SubOf { get { return _subOf; } }
        #endregion
        /// <summary>
        /// Finds the activity linked to this process through the process-activity relationship
        /// whose is_start flag is set. No match throws a localized error, two or more matches throw
        /// a general fault, and otherwise the id of the current row is returned.
        /// </summary>
        internal string GetStartActivityId(CallContext cco)
        {
            IInnovatorDatabase db = cco.DB.InnDatabase;

            //find if Process has start activity (we should have only a single one)
            string sqlStart = @"SELECT act.id 
FROM   " + db.GetTableName("ACTIVITY") + @" act 
       INNER JOIN " + db.GetTableName("WORKFLOW_PROCESS_ACTIVITY") + @" wpa 
         ON act.id = wpa.related_id 
WHERE  act.is_start = @true 
       AND wpa.source_id = @id ";

            var parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, this.Id);
            parameters.Add("@true", InnovatorDataType.boolean_, "1");
            IInnovatorDataSet rows = db.ExecuteSelectCommand(sqlStart, parameters);
            if (rows.Eof)
            {//Process has no Start activity
                XmlDocument doc = XML.CreateNewXMLDocument();
                string strErrorMessage = cco.ErrorLookup.Lookup("startWorkflow_NoStart");
                XML.SetErrorMessage(doc, FaultCodes.Aras_GeneralServerFault, strErrorMessage, "Workflow: startWorkflow: There is no Start-type activity in the workflow.");
                throw new InnovatorServerException(doc);
            }
            // The Eof check runs first, so this branch is reached only when at least one row
            // exists.
            if (rows.RowsNumber > 1)
            {//Process has more than one Start activity
                throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "Workflow: startWorkflow: Only one start activity allowed!");
            }
            return Conversions.ToString(rows["id"]);
        }

        /// <summary>
        /// Copies the current row of the result set, so the caller must pass a set positioned on a
        /// row with all seven columns; sub_of, process_owner and locked_by_id are read with ""
        /// passed as the indexer's second argument, the other columns without one.
        /// </summary>
        internal WorkflowProcess(IInnovatorDataSet rs)
        {
            _id = Conversions.ToString(rs["id"]);
            _name = Conversions.ToString(rs["name"]);
            _subOf = Conversions.ToString(rs["sub_of", ""]);
            _state = Conversions.ToString(rs["state"]);
            _processOwner = Conversions.ToString(rs["process_owner", ""]);
            _createdById = Conversions.ToString(rs["created_by_id"]);
            _lockedById = Conversions.ToString(rs["locked_by_id", ""]);
        }

        /// <summary>
        /// A null or empty id returns null without a query; otherwise the process is loaded by id
        /// with exactly the columns the constructor reads. Unlike CreateByActivityId, the result is
        /// not validated here.
        /// </summary>
        internal static WorkflowProcess CreateByProcessId(CallContext cco, string processId)
        {
            if (string.IsNullOrEmpty(processId))
                return null;

            ItemTypeInfo wftype = cco.Cache.GetItemTypeFromCache(CriteriaType.IdOrName, "Workflow Process");
            IInnovatorDataSet rs = DB.GetItemInfoFromDatabase(
                cco.DB.InnDatabase,
                cco.ErrorLookup,
                wftype,
                new string[] { "id", "name", "sub_of", "state", "locked_by_id", "process_owner", "created_by_id" },
                new ItemCriteria(cco.ErrorLookup, "id", new string[] { processId })
                );

            return new WorkflowProcess(rs);
        }

        /// <summary>
        /// Resolves the process that owns the given activity through the relationship's source_id.
        /// An empty id yields null, a missing process throws, and a found process must pass
        /// Validate for Active, so callers receive only active, unlocked processes.
        /// </summary>
        internal static WorkflowProcess CreateByActivityId(IInnovatorDatabase innovatorDatabase, IErrorLookup errorLookup, string activityId)
        {
            WorkflowProcess result = null;
            if (!string.IsNullOrEmpty(activityId))
            {
                XmlDocument doc = XML.CreateNewXMLDocument();
                string sql = @"
SELECT id, 
       name, 
       sub_of, 
       locked_by_id, 
       state, 
       process_owner, 
       created_by_id 
FROM   " + innovatorDatabase.GetTableName("WORKFLOW_PROCESS") + @"
WHERE  id = (SELECT source_id 
             FROM   " + innovatorDatabase.GetTableName("WORKFLOW_PROCESS_ACTIVITY") + @"
             WHERE  related_id = @id) ";

                var parameters = new InnovatorDBCommandParameterCollection();
                parameters.Add("@id", InnovatorDataType.item_, activityId);

                IInnovatorDataSet rs = innovatorDatabase.ExecuteSelectCommand(sql, parameters);
                if (rs.Eof)
                {
                    var errorMessage = errorLookup.Lookup("FailGetWorkflowProcess");
                    XML.SetErrorMessage(doc, FaultCodes.Aras_GeneralServerFault, errorMessage, "WorkflowProcess.CreateByActivityId: parent workflow process not found");
                    throw new InnovatorServerException(doc);
                }

                result = new WorkflowProcess(rs);
                result.Validate(errorLookup, "Active");
            }
            return result;
        }

        //checks workflow process state and locked state
        internal void Validate(IErrorLookup errorLookup, string expectedState)
        {
            // Throws unless State matches expectedState exactly (ordinal, case-sensitive). Only
            // "Active" and "Pending" have localized messages; for any other expected state the
            // localized text stays empty and only the technical text names the state.
            XmlDocument doc = XML.CreateNewXMLDocument();
            if (!(string.Equals(this.State, expectedState, StringComparison.Ordinal)))
            {
                string errorMessage = "";
                if (string.Equals(expectedState, "Active", StringComparison.Ordinal))
                    errorMessage = errorLookup.Lookup("EvaluateActivity_WorkflowProcessNotActive");
                else if (string.Equals(expectedState, "Pending", StringComparison.Ordinal))
                    errorMessage = errorLookup.Lookup("startWorkflow_ProcessNotPending");

                XML.SetErrorMessage(doc, FaultCodes.Aras_GeneralServerFault, errorMessage, "Workflow: EvaluateActivity: parent workflow process is not in " + expectedState + " state");
                throw new InnovatorServerException(doc);
            }
            // State is checked before the lock, so a process that is both in the wrong state and
            // locked reports the state error.
            if (!string.IsNullOrEmpty(this.LockedById))
            {
                throw ItemIsLockedException.Create(errorLookup, new FailedItemDetails("Workflow Process", CriteriaType.None, Id));
            }
        }

        /// <summary>
        /// Order matters here: activities are promoted first, then a SubOf activity is completed,
        /// and the process itself is promoted last, so any throw along the way stops before the
        /// process state changes.
        /// </summary>
        internal void CloseOrCancelWorkflowProcess(CallContext cco, string toState)
        {
            // Collects faults from the automatic SubOf evaluation and, on success, receives the Ok
            // response.
            var errorDocument = XML.CreateNewXMLDocument();
            IInnovatorDatabase db = cco.DB.InnDatabase;

            // Validate that process is active
            Validate(cco.ErrorLookup, "Active"); //validates state and locked state

            string sql = @"SELECT [act].[ID], 
       [act].[NAME], 
       [act].[STATE] 
FROM   " + db.GetTableName("ACTIVITY") + @" AS [act], 
       " + db.GetTableName("WORKFLOW_PROCESS_ACTIVITY") + @" AS [wpa] 
WHERE  [act].[STATE] = @state 
       AND [act].[ID] = [wpa].[RELATED_ID] 
       AND [wpa].[SOURCE_ID] = @id ";

            var parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, Id);
            parameters.Add("@state", InnovatorDataType.string_, "Active");

            IInnovatorDataSet results = db.ExecuteSelectCommand(sql, parameters);

            // Only activities still in the Active state are promoted, each one separately;
            // activities in any other state are left unchanged.
            while (!results.Eof)
            {
                WorkflowProcessActivity.Promote(db, cco.LifeCycle, Conversions.ToString(results["id"]), toState);
                results.MoveNext();
            }

            // SubOf is used as an activity id: its outgoing paths are read and it is submitted for
            // evaluation as completed with the comment Auto.
            if (!string.IsNullOrEmpty(SubOf))
            {
                sql = " SELECT [ID], [NAME]  FROM " + db.GetTableName("WORKFLOW_PROCESS_PATH") + " WHERE [SOURCE_ID]=@id";

                parameters.Clear();
                parameters.Add("@id", InnovatorDataType.item_, SubOf);

                results = db.ExecuteSelectCommand(sql, parameters);

                // With no paths there is nothing to put in the completion request, so this fails
                // as an internal error.
                if (results.Eof)
                {
                    string strErrorMessage = cco.ErrorLookup.Lookup("cancelWorkflow_InternalError");
                    XML.SetErrorMessage(errorDocument, FaultCodes.Aras_GeneralServerFault, strErrorMessage, "Workflow: cancelWorkflow: Executing the Auto - no Paths found");
                    throw new InnovatorServerException(errorDocument);
                }

                string Paths = "<Paths>";
                while (!results.Eof)
                {
                    // Ids and names are escaped because the string is later parsed as XML.
                    // Example: two paths give <Paths><Path id='A'>Approve</Path><Path
                    // id='B'>Reject</Path></Paths>.
                    Paths = Paths + "<Path id='" + System.Security.SecurityElement.Escape(Conversions.ToString(results["id"])) + "'>" + System.Security.SecurityElement.Escape(Conversions.ToString(results["name"])) + "</Path>";
                    results.MoveNext();
                }
                Paths = Paths + "</Paths>";

                string query = "<Item><Activity>" + SubOf + "</Activity><Variables /><Tasks />" + Paths + "<DelegateTo /><Comments><![CDATA[Auto]]></Comments><Authentication /><Complete>1</Complete></Item>";
                XmlDocument doc = XML.CreateNewXMLDocument(query);
                // Evaluation writes faults into errorDocument instead of throwing, so it is
                // checked right after and rethrown before the process is promoted.
                cco.Workflow.EvaluateActivityInternal(doc, errorDocument);

                if (XML.HasAnyFault(errorDocument))
                    throw new InnovatorServerException(errorDocument);
            }

            Promote(cco.DB.InnDatabase, cco.LifeCycle, toState);
            cco.XML.MakeResponseMessage(errorDocument, "Ok");
        }

        /// <summary>
        /// Writes active_date when the target is Active and closed_date for any other target (for
        /// example both "Closed" and "Cancelled" set closed_date), using the database's current
        /// time, then asks the lifecycle to promote the item to toState.
        /// </summary>
        internal void Promote(IInnovatorDatabase innovatorDatabase, Lifecycle lifeCycle, string toState)
        {
            // Promote Workflow Process State and update process dates
            string dateName = null;
            if (string.Equals(toState, "Active", StringComparison.Ordinal))
            {
                dateName = "[active_date]";
            }
            else
            {
                dateName = "[closed_date]";
            }
            string sql = " UPDATE " + innovatorDatabase.GetTableName("WORKFLOW_PROCESS") + @"
 SET    " + dateName + " = " + innovatorDatabase.sqlNow() + @"
 WHERE  [id] = @id ";
            var parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, Id);

            innovatorDatabase.ExecuteSQL(sql, parameters);

            lifeCycle.PromoteItem("Workflow Process", Id, toState, null);
        }

        /// <summary>
        /// Validates the process as Pending and unlocked, promotes it to Active with active_date
        /// stamped, and only then looks up the single start activity and activates it.
        /// </summary>
        internal void Start(CallContext cco)
        {
            this.Validate(cco.ErrorLookup, "Pending");
            this.Promote(cco.DB.InnDatabase, cco.LifeCycle, "Active");
            WorkflowProcessActivity activity = new WorkflowProcessActivity(cco, this.GetStartActivityId(cco));
            activity.Activate(cco);
        }
    }
}
