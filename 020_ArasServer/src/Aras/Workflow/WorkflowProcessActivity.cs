using System;
using System.Xml;
using Aras.Server.Core;
using Aras.Server.Security;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Workflow
{
    /// <summary>
    /// This class represents the Activity item that exists in Workflow process as the sub items of Workflow Process Activity
    /// One row in Workflow Process Activity will reference to a Activity Item. The information of an Activity is defined as
    /// a Activity Item.
    /// </summary>
    internal class WorkflowProcessActivity
    {
        private readonly CallContext _cco;
        private readonly string _id;
        private readonly string _name;
        private readonly string _state;
        private readonly string _subflow;
        private readonly string _managedById;
        private readonly string _escalateTo;
        private readonly bool _waitForAllVotes;
        private readonly bool _waitForAllInputs;
        private readonly bool _canDelegate;
        private readonly bool _canRefuse;
        private readonly bool _isStart;
        private readonly bool _isEnd;
        private readonly bool _isAuto;

        internal WorkflowProcessActivity ClonedAs;

        internal string Id
        {
            get
            {
                return _id;
            }
        }

        internal string Name
        {
            get
            {
                return _name;
            }
        }

        internal string State
        {
            get
            {
                return _state;
            }
        }

        internal string Subflow
        {
            get
            {
                return _subflow;
            }
        }

        internal string ManagedById
        {
            get
            {
                return _managedById;
            }
        }

        internal string EscalateTo
        {
            get
            {
                return _escalateTo;
            }
        }

        internal bool WaitForAllVotes
        {
            get
            {
                return _waitForAllVotes;
            }
        }

        internal bool WaitForAllInputs
        {
            get
            {
                return _waitForAllInputs;
            }
        }

        internal bool CanDelegate
        {
            get
            {
                return _canDelegate;
            }
        }

        internal bool CanRefuse
        {
            get
            {
                return  _canRefuse;
            }
        }

        internal bool IsStart
        {
            get
            {
                return _isStart;
            }
        }

        internal bool IsEnd
        {
            get
            {
                return _isEnd;
            }
        }

        internal bool IsAuto
        {
            get
            {
                return _isAuto;
            }
        }

        internal CallContext CCO
        {
            get
            {
                return _cco;
            }
        }

        internal bool IsActive
        {
            get
            {
                return string.Equals(State, "Active", StringComparison.Ordinal);
            }
        }

        internal bool IsClosed
        {
            get
            {
                return string.Equals(State, "Closed", StringComparison.Ordinal);
            }
        }

        public WorkflowProcessActivity(CallContext context, string id)
        {
            _cco = context;
            var innovatorDatabase = CCO.DB.InnDatabase;
            var activityTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.InnovatorType, "Activity");
            var dataSet = DB.GetItemInfoFromDatabase(innovatorDatabase, _cco.ErrorLookup, activityTypeInfo, new[] { "state", "subflow", "managed_by_id", "wait_for_all_votes", "wait_for_all_inputs", "can_delegate", "can_refuse", "is_start", "escalate_to", "is_end", "is_auto", "name", "id "}, new ItemCriteria(_cco.ErrorLookup, "id", new[] { id }));

            _id                     = Conversions.ToString(dataSet["id"]);
            _name                   = Conversions.ToString(dataSet["name"]);

            _state                  = Conversions.ToString(dataSet["state","" ]);
            _subflow                = Conversions.ToString(dataSet["subflow","" ]);
            _managedById            = Conversions.ToString(dataSet["managed_by_id","" ]);
            _escalateTo             = Conversions.ToString(dataSet["escalate_to","" ]);
            _waitForAllVotes        = Conversions.ToBoolean(dataSet["wait_for_all_votes", false]);
            _waitForAllInputs       = Conversions.ToBoolean(dataSet["wait_for_all_inputs", false]);
            _canDelegate            = Conversions.ToBoolean(dataSet["can_delegate", false]);
            _canRefuse              = Conversions.ToBoolean(dataSet["can_refuse", false]);
            _isStart                = Conversions.ToBoolean(dataSet["is_start", false]);
            _isEnd                  = Conversions.ToBoolean(dataSet["is_end", false]);
            _isAuto                 = Conversions.ToBoolean(dataSet["is_auto", false]);
        }

        /// <summary>
        /// Returns all the outgoing paths from this activity
        /// </summary>
        /// <returns>Outgoing Workflow Process Paths</returns>
        internal WorkflowProcessPath[] GetOutgoingPaths()
        {
            WorkflowProcessPath[]    paths = null;
            var                      innovatorDatabase = CCO.DB.InnDatabase;
            var                      tableNameActivity = innovatorDatabase.GetTableName("Activity");
            var                      tableNamePathes   = innovatorDatabase.GetTableName("WORKFLOW_PROCESS_PATH");

            var sql =
                "SELECT wpp.[ID], " + FieldNames.CRLF +
                "       wpp.[NAME], " + FieldNames.CRLF +
                "       wpp.[IS_DEFAULT], " + FieldNames.CRLF +
                "       wpp.[IS_OVERRIDE], " + FieldNames.CRLF +
                "       wpp.[IS_COMPLETE], " + FieldNames.CRLF +
                "       wpp.[RELATED_ID], " + FieldNames.CRLF +
                "       wpp.[SOURCE_ID] " + FieldNames.CRLF +
                "FROM   " + tableNamePathes + " wpp " + FieldNames.CRLF +
                "       INNER JOIN " + tableNameActivity + " act " + FieldNames.CRLF +
                "         ON wpp.[RELATED_ID] = act.[ID] " + FieldNames.CRLF +
                "WHERE  wpp.SOURCE_ID = @activity_id " + FieldNames.CRLF +
                "       AND act.[CLONED_AS] IS NULL " + FieldNames.CRLF +
                "ORDER  BY wpp.[SORT_ORDER] "
                ;

            var innovatorDBCommandParameterCollection = new InnovatorDBCommandParameterCollection();
            innovatorDBCommandParameterCollection.Add("@activity_id", InnovatorDataType.item_, Id);

            var dataSet = innovatorDatabase.ExecuteSelectCommand(sql, innovatorDBCommandParameterCollection);
            if (!dataSet.Eof)
            {
                paths = new WorkflowProcessPath[dataSet.RowsNumber];
                //Create all WorkFlowProcessPath
                for (var i = 0; i <= (dataSet.RowsNumber - 1); i++)
                {
                    paths[i] = new WorkflowProcessPath(dataSet);
                    dataSet.MoveNext(); //Move to next Path
                }
            }
            return paths;
        }

        internal void RefuseActivity(CallContext context, WorkflowProcess workflowProcess, ActivityAssignment activityAssignment, string pathName, string comments)
        {
            //Close the current assignment with the given "Reject" path
            //Create an assignment for the Source Item owner
            XmlDocument response;
            string      error;

            response       = Aras.Server.Core.XML.CreateNewXMLDocument();

            if (!CanRefuse)
            {
                error = context.ErrorLookup.Lookup("EvaluateActivity_CanRefuseDisabled");
                Aras.Server.Core.XML.SetErrorMessage(response, Aras.Server.Core.FaultCodes.Aras_GeneralServerFault, error, "Workflow: EvaluateActivity: " + error);
                throw new InnovatorServerException(response);
            }

            //Close current 'Activity Assignment' with given path
            activityAssignment.Close(context.DB.InnDatabase, context.Variables, pathName, comments, true);

            var escalateTo = EscalateTo;
            
            if (string.IsNullOrEmpty(escalateTo))
            {
                escalateTo = workflowProcess.ProcessOwner;
                if (string.IsNullOrEmpty(escalateTo))
                {
                    escalateTo = Server.Core.Workflow.GetAliasRelatedId(context.DB.InnDatabase, context.ErrorLookup, context.Cache, workflowProcess.CreatedById);
                }
            }

            //Get the owner of item in this Workflow Process, add another assignment for the task
            var newAssignment = context.Workflow.AddActivityAssignment(Id, escalateTo, null, activityAssignment.VotingWeight, true, "0");
            context.Workflow.ExecuteActivityMethodsPromotionsAndSendEmail(workflowProcess, new OnRefuseEventArgs(this, activityAssignment, newAssignment));
        }

        internal void DelegateActivity(CallContext context, WorkflowProcess workflowProcess, ActivityAssignment currentAssignment, string pathName, string assigneeId, string delegateTo, string comments)
        {
            ActivityAssignment   newAssignment;
            string               error;
            var                 response       = Aras.Server.Core.XML.CreateNewXMLDocument();

            if (!CanDelegate)
            {
                error = context.ErrorLookup.Lookup("EvaluateActivity_CanDelegateDisabled");
                Aras.Server.Core.XML.SetErrorMessage(response, Aras.Server.Core.FaultCodes.Aras_GeneralServerFault, error, "Workflow: EvaluateActivity: " + error);
                throw new InnovatorServerException(response);
            }

            var                 innDB       = context.DB.InnDatabase;
            InnovatorDataSet    data;
            var                 assignTable = innDB.GetTableName("ACTIVITY_ASSIGNMENT");
            string              statement;
            string              execSource          = null;
            var                 applyNewAssignment  = true;
            var                 alreadyClosed       = false;
            var                 weightTransferred   = false;
            string              closedAssignmentId  = null;
            string              closedPath          = null;
            var                 weight              = 0;
            var                 otherWeight         = 0;
            string              task;

            statement = " SELECT [id], " + innDB.sqlNull() + "([consolidate_ondelegate], @voting_weight) AS [consolidate_ondelegate]  FROM " + innDB.GetTableName(context.Cache.GetItemTypeFromCache(CriteriaType.InnovatorType, "Activity")) + " WHERE [id] = @id";

            var parameters = new InnovatorDBCommandParameterCollection();

            parameters.Add("@id", InnovatorDataType.item_, Id);
            parameters.Add("@voting_weight", InnovatorDataType.string_, "0");

            data = innDB.ExecuteSelectCommand(statement, parameters);
            if (!data.Eof)
            {
                var consolidateOnDelegate = Conversions.ToBoolean(data[1, false]);
                if (consolidateOnDelegate)
                {
                    parameters.Clear();
                    parameters.Add("@id", InnovatorDataType.item_, Id);
                    parameters.Add("@asmnt_id", InnovatorDataType.item_, currentAssignment.Id);
                    parameters.Add("@delegate_to_id", InnovatorDataType.item_, delegateTo);
                    parameters.Add("@is_disabled", InnovatorDataType.boolean_, "1");
                    parameters.Add("@path", InnovatorDataType.string_, "");
                    parameters.Add("@voting_weight", InnovatorDataType.integer_, 0);

                    statement = " SELECT [id], " + innDB.sqlNull() + "([voting_weight], @voting_weight) AS [voting_weight], " + innDB.sqlNull() + "([path], @path)  FROM " + assignTable + " WHERE ([is_disabled]<>@is_disabled OR [is_disabled] IS NULL) AND [source_id]=@id AND [related_id]=@delegate_to_id AND [id]<>@asmnt_id";

                    execSource = " SELECT [id], " + innDB.sqlNull() + "([voting_weight], @voting_weight) AS [voting_weight]  FROM " + assignTable + " WHERE [id] = @id";

                    data = innDB.ExecuteSelectCommand(statement + " AND [closed_on] IS NULL", parameters);

                    var parameters2 = new InnovatorDBCommandParameterCollection();
                    parameters2.Add("@id", InnovatorDataType.item_, currentAssignment.Id);
                    parameters2.Add("@voting_weight", InnovatorDataType.integer_, 0);

                    if (!data.Eof)
                    {
                        closedAssignmentId = Conversions.ToString(data[0]);
                        weight             = Conversions.ToInteger(data[1]);

                        data = innDB.ExecuteSelectCommand(execSource, parameters2);
                        if (!data.Eof)
                        {
                            otherWeight = Conversions.ToInteger(data[1]);
                            weight      = weight + otherWeight;
                            task        = "UPDATE " + assignTable + " SET [voting_weight]=@voting_weight WHERE [id]=@id";

                            parameters.Clear();
                            parameters.Add("@voting_weight", InnovatorDataType.integer_, Conversions.ToString(weight));
                            parameters.Add("@id", InnovatorDataType.item_, closedAssignmentId);

                            innDB.ExecuteSQL(task, parameters);
                            applyNewAssignment = false;
                        }
                    }

                    if (applyNewAssignment)
                    {
                        data = innDB.ExecuteSelectCommand(statement + " AND closed_on IS NOT NULL", parameters);
                        if (!data.Eof)
                        {
                            closedAssignmentId = Conversions.ToString(data[0]);
                            closedPath         = Conversions.ToString(data[2]);

                            task = " SELECT id," + innDB.sqlNull() + "(voting_weight,0) voting_weight  FROM " + assignTable + " WHERE id=@id";

                            data = innDB.ExecuteSelectCommand(task, parameters2);
                            weight = 0;
                            if (!data.Eof)
                            {
                                weight = Conversions.ToInteger(data[1]);
                            }

                            task = " SELECT id," + innDB.sqlNull() + "(voting_weight,0) voting_weight  FROM " + assignTable + " WHERE is_disabled!='1' AND closed_on IS NOT NULL AND source_id=@id AND path=@name";

                            parameters.Clear();
                            parameters2.Add("@id", InnovatorDataType.item_, Id);
                            parameters2.Add("@name", InnovatorDataType.string_, closedPath);

                            otherWeight = weight;
                            data = innDB.ExecuteSelectCommand(task, parameters2);

                            while (!data.Eof)
                            {
                                otherWeight = otherWeight + Conversions.ToInteger(data[1]);
                                data.MoveNext();
                            }

                            if (otherWeight >= 100)
                            {
                                applyNewAssignment = false;
                                alreadyClosed      = true;
                            }
                            else
                            {
                                applyNewAssignment    = false;
                                alreadyClosed         = false;
                                weightTransferred     = true;
                                task                  = " UPDATE " + assignTable + " SET voting_weight=@voting_weight WHERE id=@id";

                                parameters.Clear();
                                parameters.Add("@voting_weight", InnovatorDataType.integer_, otherWeight);
                                parameters.Add("@id", InnovatorDataType.item_, closedAssignmentId);

                                innDB.ExecuteSQL(task, parameters);
                                task = " UPDATE " + assignTable + " SET [voting_weight]=@voting_weight, [closed_on]=" + innDB.sqlNow() + ", [closed_by]=@closed_by, [is_disabled]=@is_disabled, [path]=@path, [comments]=@comments  WHERE [id]=@id";

                                parameters.Clear();
                                parameters.Add("@voting_weight", InnovatorDataType.integer_, "voting_weight-" + Conversions.ToString(otherWeight));
                                parameters.Add("@closed_by", InnovatorDataType.item_, context.Variables.GetUserID());
                                parameters.Add("@id", InnovatorDataType.item_, currentAssignment.Id);
                                parameters.Add("@path", InnovatorDataType.string_, closedPath);
                                parameters.Add("@comments", InnovatorDataType.string_, comments);
                                parameters.Add("@is_disabled", InnovatorDataType.boolean_, "0");
                                innDB.ExecuteSQL(task, parameters);
                            }
                        }
                    }
                }
            }

            if (!alreadyClosed && !weightTransferred)
            {
                currentAssignment.Close(context.DB.InnDatabase, context.Variables, pathName, comments, true);
            }

            if (applyNewAssignment)
            {
                statement = "SELECT " + innDB.sqlNull() + "([voting_weight], 0) AS [voting_weight], [is_required] FROM " + assignTable + " WHERE [id] = @id";
                parameters.Clear();
                parameters.Add("@id", InnovatorDataType.item_, currentAssignment.Id);
                data = innDB.ExecuteSelectCommand(statement, parameters);

                var id = context.Cache.GetIdentityInfoFromCache(CriteriaType.Id, assigneeId);
                if (!id.IsAlias)
                {
                    statement    = " SELECT member.related_id  FROM " + innDB.GetTableName("MEMBER") + " member, " + innDB.GetTableName("IDENTITY") + " ident  WHERE member.source_id = @id AND ident.id = member.source_id AND member.related_id NOT IN (@aliasIdList)";
                    parameters.Clear();
                    parameters.Add("@id", InnovatorDataType.item_, assigneeId);
                    parameters.Add("@aliasIdList", InnovatorDataType.string_, string.Join(",", Aras.Server.Security.Permissions.Current.GetIsAliasIdentitiesList()));
                    var members = innDB.ExecuteSelectCommand(statement, parameters);

                    while (!members.Eof)
                    {
                        //if the given assignee is not an alias then should check IsAlias for every user(normal, alias user) in that group.
                        context.Workflow.AddActivityAssignment(Id, Conversions.ToString(members["related_id"]), null, Conversions.ToString(data[0]), Conversions.ToBoolean(data[1, false]), "0");
                        members.MoveNext();
                    }
                }

                newAssignment = context.Workflow.AddActivityAssignment(Id, delegateTo, null, Conversions.ToString(data[0]), Conversions.ToBoolean(data[1, false]), "0");
            }
            else
            {
                newAssignment = currentAssignment;
            }

            //Apply 'DeligateTo' methods and notify new assignee...
            context.Workflow.ExecuteActivityMethodsPromotionsAndSendEmail(workflowProcess, new OnDelegateEventArgs(this, currentAssignment, newAssignment, delegateTo));
            if (alreadyClosed && !weightTransferred)
            {
                var workFlowProcess_Path_Table = innDB.GetTableName("WORKFLOW_PROCESS_PATH");

                execSource = " SELECT [id], " + innDB.sqlNull() + "([is_default], '0'), [related_id], " + innDB.sqlNull() + "([is_override], '0')  FROM " + workFlowProcess_Path_Table + " WHERE [name]=@name AND [source_id]=@id order by sort_order";

                parameters.Clear();
                parameters.Add("@id", InnovatorDataType.item_, Id);
                parameters.Add("@name", InnovatorDataType.string_, closedPath);

                data = innDB.ExecuteSelectCommand(execSource, parameters);

                if (!data.Eof)
                {
                    var request = XML.CreateNewXMLDocument("<Item>" + "\t" + "<Activity>" + Id + "</Activity>" + "\t" + "<ActivityAssignment>" + currentAssignment.Id + "</ActivityAssignment>" + "\t" + "<Variables/>" + "\t" + "<Tasks/>" + "\t" + "<Paths><Path /></Paths>" + "\t" + "<DelegateTo/>" + "\t" + "<Comments/>" + "\t" + "<Authentication/>" + "\t" + "<Complete>1</Complete></Item>");
                    var path    = (XmlElement)request.SelectSingleNode("//Paths/Path");
                    path.InnerText = closedPath;
                    path.SetAttribute("id", Conversions.ToString(data[0]));
                    path.SetAttribute("is_default", Conversions.ToString(data[1]));
                    path.SetAttribute("target_activity", Conversions.ToString(data[2]));
                    path.SetAttribute("is_override", Conversions.ToString(data[3]));
                    var comment = (XmlElement)request.SelectSingleNode("//Comments");
                    comment.InnerText = comments;
                    context.Workflow.EvaluateActivityInternal(request, response);
                    if (XML.HasNonZeroFault(response))
                    {
                        throw new InnovatorServerException(response);
                    }
                }
            }
            context.XML.MakeResponseMessage(response, "Ok");
        }

        /// <summary>
        /// Transitions activity to the specified state
        /// </summary>
        /// <param name="connection">current database connection</param>
        /// <param name="lifeCycle">current lifecycle</param>
        /// <param name="toState">state to transition to</param>
        internal void Promote(IInnovatorDatabase connection, Lifecycle lifeCycle, string toState)
        {
            Promote(connection, lifeCycle, Id, toState);
        }


        /// <summary>
        /// Transitions specified activity to the specified state
        /// </summary>
        /// <param name="connection">current database connection</param>
        /// <param name="lifeCycle">current lifecycle</param>
        /// <param name="activityId">activity ID</param>
        /// <param name="toState">the new state</param>
        internal static void Promote(IInnovatorDatabase connection, Lifecycle lifeCycle, string activityId, string toState)
        {
            string dateField = null;

            if (string.Equals(toState, "Active", StringComparison.Ordinal))
            {
                dateField = "[active_date]";
            }
            else
            {
                dateField = "[closed_date]";
            }

            var sql = 
                " UPDATE " + connection.GetTableName("Activity") +
                " SET " + dateField + " = " +connection.sqlNow() +
                " WHERE [id] = @activity_id";

            var parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@activity_id", InnovatorDataType.item_, activityId);

            connection.ExecuteSQL(sql, parameters);
            lifeCycle.PromoteItem("Activity", activityId, toState, null);
        }

        /// <summary>
        /// Apply methods to activity, specific for event type. 
        /// </summary>
        /// <param name="workflowEventArgs">The event args, wraps the activity for which will be applied methods.</param>
        internal void ExecuteActivityMethods(WorkflowEventArgs workflowEventArgs)
        {
            var innDB   = CCO.DB.InnDatabase;
            //Has the Method/Action been defined for this workflow event?

            var   sql  = 
                "SELECT [RELATED_ID] " + FieldNames.CRLF +
                "FROM   " + innDB.GetTableName("ACTIVITY_METHOD") + FieldNames.CRLF +
                "WHERE  [SOURCE_ID] = @id " + FieldNames.CRLF +
                "       AND [EVENT] = @name " + FieldNames.CRLF +
                "ORDER  BY [SORT_ORDER] "
                ;

            var parameters      = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, Id);
            parameters.Add("@name", InnovatorDataType.string_, workflowEventArgs.EventName);

            var activityMethodDataSet = innDB.ExecuteSelectCommand(sql, parameters);
            if (activityMethodDataSet.Eof)
            {
                return;
            }
            
            //Simulate a Workflow event completion to allow a method(s) on the item's activity to be applied
            var activityAnchor      = XML.CreateNewXMLDocument();
            //Load full activity item for event context.
            CCO.GetItem.GetSingleItem("Activity", Id, null, activityAnchor);
            
            if (XML.HasAnyFault(activityAnchor))
            {
                throw new InnovatorServerException(activityAnchor);
            }

            var sourceRequest       = XML.CreateNewXMLDocument();
            XML.CopyXmlDocument(sourceRequest, activityAnchor);
            
            var responseItemNode    = CCO.XML.GetNotNullResponseItem(sourceRequest);
            
            var eventType           = workflowEventArgs.EventType;
            workflowEventArgs.AddRequiredPropertiesToItem(responseItemNode);

            while (!activityMethodDataSet.Eof)
            {
                CCO.ApplyItem.ExecuteMethodById(Conversions.ToString(activityMethodDataSet["related_id"]),
                    sourceRequest, activityAnchor, Server.Core.Workflow.WorkflowEventToEventSpecificData(eventType), workflowEventArgs);
                if (XML.HasAnyFault(activityAnchor))
                {
                    throw new InnovatorServerException(activityAnchor);
                }
                activityMethodDataSet.MoveNext();
            }
        }

        internal void EscalateActivity(CallContext context, WorkflowProcess workflowProcess, ActivityAssignment activityAssignment, bool ignoreActivityState, string escalateTo, bool isRequired, string votingWeight)
        {
            if (escalateTo == null)
            {
                throw new ArgumentNullException("escalateTo");
            }
            
            var specialIdentities = context.Workflow.GetSourceItemSpecialIdentities(workflowProcess.Id);
            if (string.Equals(escalateTo, SysIdentities.Creator))
            {
                escalateTo = specialIdentities.Creator;
            }
            else if (string.Equals(escalateTo, SysIdentities.Owner))
            {
                escalateTo = specialIdentities.Owner;
            }
            else if (string.Equals(escalateTo, SysIdentities.Manager))
            {
                escalateTo = specialIdentities.Manager;
            }

            var newAssignment = context.Workflow.AddActivityAssignment(Id, escalateTo, null, votingWeight, isRequired, "0");
            context.Workflow.ExecuteActivityMethodsPromotionsAndSendEmail(workflowProcess, new OnEscalateEventArgs(this, activityAssignment, newAssignment), ignoreActivityState);
        }

        internal void EscalateActivity(CallContext context, WorkflowProcess workflowProcess, ActivityAssignment activityAssignment, string pathName, string comments)
        {
            //Close the current assignment with the given "Reject" path
            //Create an assignment for the escalation item
            activityAssignment.Close(context.DB.InnDatabase, context.Variables, pathName, comments, true);

            var escalateTo = EscalateTo;

            if (string.IsNullOrEmpty(escalateTo))
            {
                escalateTo = workflowProcess.ProcessOwner;
                if (string.IsNullOrEmpty(escalateTo))
                {
                    escalateTo = Server.Core.Workflow.GetAliasRelatedId(context.DB.InnDatabase, context.ErrorLookup, context.Cache, workflowProcess.CreatedById);
                }
            }

            EscalateActivity(context, workflowProcess, activityAssignment, false, escalateTo, true, null);
        }

        /// <summary>
        /// Closes activity by executing with 'OnClose' method, switching the lifecycle state to 'Closed' and 
        /// resending notification email 
        /// </summary>
        /// <param name="context">current context</param>
        /// <param name="activityAssignment">assignment</param>
        /// <param name="workflowProcess">workflow process </param>
        internal void Close(CallContext context, ActivityAssignment activityAssignment, WorkflowProcess workflowProcess)
        {
            context.Workflow.ExecuteActivityMethodsPromotionsAndSendEmail(workflowProcess, new OnCloseEventArgs(this, activityAssignment));
            Promote(context.DB.InnDatabase, context.LifeCycle, "Closed");
        }

        /// <summary>
        /// Initiates this activity by assigning to the actors in it, executing OnActivate and OnAssign methods
        /// and switching appropriate activity statuses
        /// If the activity has to wait for all inputs, otherwise it does nothing.
        /// If the activity has to be cloned and the current lifecycle state is "Closed" it will be cloned first.
        /// If activity is subflowed, subflow process will be created
        /// If activity doesn't have asssignments assigned in its dialogue, automatically creates task for the owner or 
        /// manager of the source item for which the process was started
        /// </summary>
        /// <param name="callContext">workflow during which the activation occur</param>
        internal void Activate(CallContext callContext)
        {
            if (IsActive)
            {
                return;
            }

            WorkflowProcessActivity fromActivity     = this;

            var                     innDB           = callContext.DB.InnDatabase;

            var                     tableNameActivity = innDB.GetTableName("Activity");
            var                     tableNamePrcPath  = innDB.GetTableName("WORKFLOW_PROCESS_PATH");

            var                     process          = WorkflowProcess.CreateByActivityId(callContext.DB.InnDatabase, callContext.ErrorLookup, Id);

            string                  statement        = null;
            InnovatorDataSet        data             = null;

            var                     parameters       = new InnovatorDBCommandParameterCollection();
            
            if (WaitForAllInputs)
            {
                statement = "SELECT wpp.id " + FieldNames.CRLF +
                    "FROM   " + tableNamePrcPath + " wpp " + FieldNames.CRLF +
                    "       INNER JOIN " + tableNameActivity + " act " + FieldNames.CRLF +
                    "         ON wpp.source_id = act.id " + FieldNames.CRLF +
                    "WHERE  wpp.related_id = @activity_id " + FieldNames.CRLF +
                    "       AND " + innDB.sqlNull() + "(wpp.is_complete, '0') = @false " + FieldNames.CRLF +
                    "       AND " + innDB.sqlNull() + "(wpp.is_disabled, '0') = @false " + FieldNames.CRLF +
                    "       AND act.cloned_as IS NULL ";

                parameters.Clear();
                parameters.Add("@false", InnovatorDataType.boolean_, "0");
                parameters.Add("@activity_id", InnovatorDataType.item_, Id);

                data = innDB.ExecuteSelectCommand(statement, parameters);
                if (!data.Eof)
                {
                    return;
                }
            }


            WorkflowProcessValidation validation = null;
            WorkflowProcessActivity mappedActivity = null;
            if (IsClosed)
            {
                validation = new WorkflowProcessValidation(callContext, process);
                if (validation.IsMapped)
                {
                    validation.RestoreIfRequires(this);
                    //this is $sourceActivity
                    //We need to replace our activity by already cloned.
                    mappedActivity = validation.FindMappedActivity(Id);
                    if (mappedActivity.ClonedAs != null)
                    {
                        fromActivity = mappedActivity.ClonedAs;
                    }
                }
                else
                {
                    // clone activity
                    fromActivity = Clone(callContext, process.Id);
                }
            }

            callContext.Workflow.ExecuteActivityMethodsPromotionsAndSendEmail(process, new OnActivateEventArgs(fromActivity));
            if (fromActivity.IsEnd)
            {
                fromActivity.Promote(callContext.DB.InnDatabase, callContext.LifeCycle, "Active");
                process.CloseOrCancelWorkflowProcess(callContext, "Closed");
                return;
            }

            // need to notify the owner or manager of the item that this process was started for (a dependency)
            // get the item that this process was started for, then get its owner, the manager or see if a method assigned to the process...
            statement    = FieldNames.CRLF +
                "SELECT DISTINCT [source_type] AS [itemtypeid], " + FieldNames.CRLF +
                "                [source_id]   AS [itemid] " + FieldNames.CRLF +
                "FROM   " + innDB.GetTableName("WORKFLOW") + FieldNames.CRLF +
                "WHERE  [related_id] = @process_id "
                ;

            parameters.Clear();
            parameters.Add("@process_id", InnovatorDataType.item_, process.Id);
            data = innDB.ExecuteSelectCommand(statement, parameters);

            string typeName    = null;
            string typeId      = null;
            string itemId      = null;
            if (!data.Eof)
            {
                var typeInfo = callContext.Cache.GetItemTypeFromCache(CriteriaType.Id, Conversions.ToString(data["itemtypeid"]));
                typeName     = typeInfo.Name;
                itemId       = Conversions.ToString(data["itemid"]);
                typeId       = typeInfo.Id;
            }
            else
            {
                throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "Source item for Workflow Process not found");
            }

            if (!string.IsNullOrEmpty(fromActivity.Subflow))
            {
                callContext.Workflow.ActivateActivity_HandleSubflow(fromActivity, process, typeName, itemId, typeId);
                return;
            }
            
            // reset the owner and manager assignements...
            // go thru the assignments to see if owner or manager is there. if so, replace with the current top item's owner and manager.
            statement    = FieldNames.CRLF +
                "SELECT ass.id     a_id, " + FieldNames.CRLF +
                "       ident.name i_name " + FieldNames.CRLF +
                "FROM   [ACTIVITY_ASSIGNMENT] ass " + FieldNames.CRLF +
                "       INNER JOIN [IDENTITY] ident " + FieldNames.CRLF +
                "         ON ass.related_id = ident.id " + FieldNames.CRLF +
                "WHERE  ass.source_id = @activity_id " + FieldNames.CRLF +
                "       AND ( ident.name = @creator " + FieldNames.CRLF +
                "              OR ident.name = @owner " + FieldNames.CRLF +
                "              OR ident.name = @manager ) "
                ;

            parameters.Clear();
            parameters.Add("@activity_id", InnovatorDataType.item_, fromActivity.Id);
            parameters.Add("@creator", InnovatorDataType.string_, "Creator");
            parameters.Add("@owner", InnovatorDataType.string_, "Owner");
            parameters.Add("@manager", InnovatorDataType.string_, "Manager");

            data = innDB.ExecuteSelectCommand(statement, parameters);
            SpecialIdentities spi = null;
            if (!data.Eof)
            {
                spi = callContext.Workflow.GetSpecialIdentitiesId(typeId, itemId);
                while (!data.Eof)
                {
                    statement = " UPDATE " + callContext.Workflow.TableActivityAssignment + " SET related_id = @related_id " + " WHERE id = @id ";
                    parameters.Clear();

                    var value = Conversions.ToString(data["i_name"]);
                    if (string.Equals(value, "Creator"))
                    {
                        parameters.Add("@related_id", InnovatorDataType.item_, spi.Creator);
                    } 
                    else if (string.Equals(value, "Owner"))
                    {
                        if (spi.Owner.Length > 0)
                        {
                            parameters.Add("@related_id", InnovatorDataType.item_, spi.Owner);
                        } 
                        else
                        {
                            parameters.Add("@related_id", InnovatorDataType.item_, spi.Creator);
                        }
                    }
                    else if (string.Equals(value, "Manager"))
                    {
                        if (spi.Manager.Length > 0)
                        {
                            parameters.Add("@related_id", InnovatorDataType.item_, spi.Manager);
                        } 
                        else
                        {
                            parameters.Add("@related_id", InnovatorDataType.item_, spi.Creator);
                        }
                    }
                    parameters.Add("@id", InnovatorDataType.item_, Conversions.ToString(data["a_id"]));
                    innDB.ExecuteSQL(statement, parameters);
                    data.MoveNext();
                }
            }
            
            if (fromActivity.IsAuto)
            {
                callContext.Workflow.ActivateActivity_HandleIsAutoActivity(fromActivity);
                return;
            }

            //We need find all identities that must be added as assignments, including members
            statement =
                "SELECT [ID], " + FieldNames.CRLF +
                "       [RELATED_ID], " + FieldNames.CRLF +
                "       [VOTING_WEIGHT], " + FieldNames.CRLF +
                "       [ESCALATE_TO], " + FieldNames.CRLF +
                "       [FOR_ALL_MEMBERS] " + FieldNames.CRLF +
                "FROM   " + callContext.Workflow.TableActivityAssignment + FieldNames.CRLF +
                "WHERE  [SOURCE_ID] = @id "
            ;

            parameters.Clear();
            parameters.Add("@id", InnovatorDataType.item_, fromActivity.Id);
            var sortedData = innDB.ExecuteSelectCommand(statement, parameters);
            callContext.Workflow.CreateAssignments(process, sortedData, fromActivity);

            callContext.Workflow.ExecuteActivityMethodsPromotionsAndSendEmail(process, new OnAssignEventArgs(fromActivity));
            
            fromActivity.Promote(callContext.DB.InnDatabase, callContext.LifeCycle, "Active");
        }

        internal WorkflowProcessActivity Clone(CallContext callContext, string processId)
        {
            var response       = XML.CreateNewXMLDocument();

            var innDB          = callContext.DB.InnDatabase;
            var typeActivity   = callContext.Cache.GetItemTypeFromCache(CriteriaType.InnovatorType, "Activity");
            var tableActivity  = innDB.GetTableName(typeActivity);
            var tableAssignment= innDB.GetTableName("ACTIVITY_ASSIGNMENT");

            var data           = XML.CreateNewXMLDocument("<Item type='Workflow Process' action='edit' doGetItem='0' />");
            var source         = data.DocumentElement;
            
            source.SetAttribute("id", processId);
            callContext.XML.CreateNewRelationship("Workflow Process Activity", source, "", response);
            
            var clonedRel      = (XmlElement)source.SelectSingleNode("Relationships/Item[@type='Workflow Process Activity']/related_id/Item[@type='Activity']");
            var cloneActivityID= clonedRel.GetAttribute("id");

            var dataSql        = " SELECT " + typeActivity.GetPropertyNamesForSelectAll(callContext.Cache) + " FROM " + tableActivity + " WHERE [ID] = @id ";
            var parameters     = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, Id);
            var dataSet        = innDB.ExecuteSelectCommand(dataSql, parameters);

            if (!dataSet.IsNull("cloned_as"))
            {
                throw ServerExceptionFactory.Create(callContext.ErrorLookup, typeof (ActivityIsClonedAlreadyException));
            }
            callContext.Workflow.FillNodeWithNonSystemProps(dataSet, typeActivity, clonedRel);

            XML.RemoveItemProperty(clonedRel, "active_date");
            XML.RemoveItemProperty(clonedRel, "closed_date");

            //we need to mark activity as cloned
            dataSql = "UPDATE " + tableActivity + FieldNames.CRLF +
            "SET    cloned_as = @new_activity_id " + FieldNames.CRLF +
            "WHERE  id = @id ";

            parameters.Clear();
            parameters.Add("@new_activity_id", InnovatorDataType.item_, DB.EscapeString(cloneActivityID));
            parameters.Add("@id", InnovatorDataType.item_, DB.EscapeString(Id));
            innDB.ExecuteSQL(dataSql, parameters);

            callContext.Workflow.CopyRelationshipsFromTemplate(clonedRel, Id,
                callContext.Cache.GetItemTypeFromCache(CriteriaType.InnovatorType, "Activity Task"),
                "Activity Task", "");
            callContext.Workflow.CopyRelationshipsFromTemplate(clonedRel, Id,
                callContext.Cache.GetItemTypeFromCache(CriteriaType.InnovatorType, "Activity Transition"),
                "Activity Transition", "");
            callContext.Workflow.CopyRelationshipsFromTemplate(clonedRel, Id,
                callContext.Cache.GetItemTypeFromCache(CriteriaType.InnovatorType, "Activity Variable"),
                "Activity Variable", "");
            callContext.Workflow.CopyRelationshipsFromTemplate(clonedRel, Id,
                callContext.Cache.GetItemTypeFromCache(CriteriaType.InnovatorType, "Activity Method"),
                "Activity Method", "");

            var assignmentTypeInfo = callContext.Cache.GetItemTypeFromCache(CriteriaType.InnovatorType, "Activity Assignment");
            dataSql = " SELECT " + assignmentTypeInfo.GetPropertyNamesForSelectAll(callContext.Cache)
            + " FROM " + tableAssignment
            + " WHERE source_id=@id "
            + " AND " + callContext.DB.InnDatabase.sqlNull() + "(is_disabled,'0')=@is_disabled";
            parameters.Clear();
            parameters.Add("@id",          InnovatorDataType.item_,    Id);
            parameters.Add("@is_disabled", InnovatorDataType.boolean_, "0");

            dataSet = innDB.ExecuteSelectCommand(dataSql, parameters);
            while (!dataSet.Eof)
            {
                var assignment = callContext.XML.CreateNewRelationship("Activity Assignment", clonedRel, Conversions.ToString(dataSet["related_id"]), response);
                callContext.Workflow.FillNodeWithNonSystemProps(dataSet, assignmentTypeInfo, assignment);
                XML.SetItemProperty(assignment, "sort_order", Conversions.ToString(dataSet["sort_order"]));
                XML.SetItemProperty(assignment, "is_disabled", "0");
                XML.RemoveItemProperty(assignment, "closed_by");
                XML.RemoveItemProperty(assignment, "closed_on");
                XML.RemoveItemProperty(assignment, "comments");
                XML.RemoveItemProperty(assignment, "path");
                dataSet.MoveNext();
            }

            // clean up the activity
            var emailTypeInfo = callContext.Cache.GetItemTypeFromCache(CriteriaType.InnovatorType, "Activity Email");

            dataSql = "SELECT " + emailTypeInfo.GetPropertyNamesForSelectAll(callContext.Cache) + FieldNames.CRLF +
            "FROM   " + innDB.GetTableName(emailTypeInfo) + FieldNames.CRLF +
            "WHERE  [source_id] = @id ";

            dataSet = innDB.ExecuteSelectCommand(dataSql, parameters);

            while (!dataSet.Eof)
            {
                var emailItem = callContext.XML.CreateNewRelationship("Activity EMail", clonedRel, Conversions.ToString(dataSet["related_id"]), response);
                XML.SetItemProperty(emailItem, "sort_order", Conversions.ToString(dataSet["sort_order"]));
                callContext.Workflow.FillNodeWithNonSystemProps(dataSet, emailTypeInfo, emailItem);
                dataSet.MoveNext();
            }

            callContext.ApplyItem.EditItem(data, response);

            if (XML.HasNonZeroFault(response))
            {
                throw new InnovatorServerException(response);
            }
            return new WorkflowProcessActivity(callContext, cloneActivityID);
        }
    }
}
