/*
 * Builds the in-basket grid for one user as a single table markup string. It lists three kinds of
 * assigned work: workflow activities, project activities of type Activity2, and FMEA action items.
 * GetAssignedTasks reads switches from a params node and writes the header and column definitions.
 * It then appends rows from each private builder in a fixed order: workflow, project, action. The
 * finished markup is stored as the text of one Item in the response. The builders share the cache,
 * variables and database handle captured by the constructor, and report problems by writing a
 * fault or error message into the response document.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using Aras.IOM;
using Aras.Server.Security;

namespace Aras.Server.Core
{
    /// <summary>
    /// Each row it produces has a lock icon cell, a type icon cell, seven display cells matching
    /// the nine header columns, and userdata entries whose assignmentType key tells workflow,
    /// project and action rows apart.
    /// </summary>
    public class Tasks : CCProxy
    {
        /// <summary>
        /// Metadata cache used to resolve item types, property patterns and identity keyed names
        /// without extra queries.
        /// </summary>
        private ICache cache;
        /// <summary>
        /// Session variables; GetUserID supplies the fallback user and the id compared against lock
        /// owners to choose the lock icon.
        /// </summary>
        private IVariables variables;
        /// <summary>
        /// Database wrapper whose InnDatabase member serves raw SQL selects and identity list
        /// lookups.
        /// </summary>
        private IDatabase Db;

        /// <summary>
        /// All three handles come from the same call context, so an instance is only meaningful
        /// within the request that created it.
        /// </summary>
        internal Tasks(CallContext callContext)
            : base(callContext)
        {
            this.cache = callContext.Cache;
            this.variables = callContext.Variables;
            this.Db = callContext.DB;
        }

        /// <summary>
        /// Fills outDom either with one Item holding the whole table markup or with a fault; inDom
        /// must carry a params node, and the workflow builder also reads inDom directly.
        /// </summary>
        internal void GetAssignedTasks(XmlDocument inDom, XmlDocument outDom)
        {
            XmlNode tmpNode;
            string workflowTasks;
            string projectTasks;
            string actionTasks;
            string inBasketViewMode;
            string userID;
            StringBuilder sb = new StringBuilder();

            // All four children are required by the XPath; if any one is missing the method
            // returns with outDom untouched and no fault set.
            tmpNode = inDom.SelectSingleNode("//params[workflowTasks and projectTasks and actionTasks and inBasketViewMode]");
            if (tmpNode == null)
            {
                return;
            }
            workflowTasks = tmpNode.SelectSingleNode("workflowTasks").InnerText;
            projectTasks = tmpNode.SelectSingleNode("projectTasks").InnerText;
            actionTasks = tmpNode.SelectSingleNode("actionTasks").InnerText;
            inBasketViewMode = tmpNode.SelectSingleNode("inBasketViewMode").InnerText;
            System.Xml.XmlNode userIdNode = tmpNode.SelectSingleNode("userID");
            // An absent userID node, or one holding only whitespace, falls back to the session
            // user, so callers may omit it to mean "me".
            if (userIdNode == null || userIdNode.InnerText.Trim().Length == 0)
            {
                userID = variables.GetUserID();
            }
            else
            {
                userID = userIdNode.InnerText;
            }


            // Cells are split on "|" and HTML rendering is off; the nine header cells line up with
            // the nine cells every builder writes per row.
            sb.Append("<table draw_grid=\"true\" delim=\"|\" enablehtml=\"false\">");
            sb.Append("<thead><th></th><th><![CDATA[Type]]></th><th><![CDATA[Workflow/Project]]></th><th><![CDATA[Activity]]></th><th><![CDATA[Status]]></th><th><![CDATA[Start Date]]></th><th><![CDATA[End Date]]></th><th><![CDATA[Instructions]]></th><th><![CDATA[Assigned To]]></th></thead>");
            // These stay empty unless project activities are considered below, and the empty
            // values are still passed through GetUIDatePattern.
            string activityStartDatePattern = "";
            string activityEndDatePattern = "";

            // The test is against "-1", not "1", so a value such as "0" still loads the Activity2
            // date patterns even though no project rows will be added.
            if (projectTasks != "-1")
            {
                ItemTypeInfo activity2TypeInfo = cache.GetItemTypeFromCache(CriteriaType.Name, "Activity2");
                string activity2TypeId = activity2TypeInfo.Id;
                PropertyInfo startDateProperty = cache.GetPropertyInfoFromCache(activity2TypeId, "date_start_sched");
                // A missing start-date property ends the request with a general server fault
                // before any table is written.
                if (startDateProperty == null)
                {
                    XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "Property date_start_sched is not found");
                    return;
                }
                PropertyInfo endDateProperty = cache.GetPropertyInfoFromCache(activity2TypeId, "date_due_sched");
                activityStartDatePattern = startDateProperty.Pattern;
                activityEndDatePattern = endDateProperty.Pattern;
            }
            // An IOM session over this call context provides the I18N context that turns stored
            // property patterns into UI date patterns and supplies the locale.
            IOMConnection connection = new IOMConnection(CCO);
            Innovator innovator = new Innovator(connection);
            I18NSessionContext context = innovator.getI18NSessionContext();
            // Converting after the lookup means both date columns get a UI pattern even when the
            // stored patterns were left empty.
            activityStartDatePattern = context.GetUIDatePattern(activityStartDatePattern);
            activityEndDatePattern = context.GetUIDatePattern(activityEndDatePattern);

            // Placeholder {0} is the start pattern, {2} the end pattern and {1} the locale shared
            // by both date columns; only columns 5 and 6 sort as dates.
            sb.AppendFormat("<columns>" +
                "<column width='30' edit='NOEDIT' align='left' colname='L' order='0' />" +
                "<column width='50' edit='NOEDIT' align='left' order='1' />" +
                "<column width='205' edit='NOEDIT' align='left' order='2' />" +
                "<column width='200' edit='NOEDIT' align='left' order='3' />" +
                "<column width='70' edit='NOEDIT' align='middle' order='4' />" +
                "<column width='80' edit='NOEDIT' align='middle' order='5' sort='DATE'" +
                    " inputformat='{0}'" +
                    " locale='{1}'" +
                    " bgInvert='false' TEXTCOLORINVERT='true'/>" +
                "<column width='80' edit='NOEDIT' align='middle' order='6' sort='DATE'" +
                    " inputformat='{2}'" +
                    " locale='{1}'" +
                    " bgInvert='false' TEXTCOLORINVERT='true'/>" +
                "<column width='270' edit='NOEDIT' align='left' order='7' />" +
                "<column width='100' edit='NOEDIT' align='left' order='8' />" +
                "</columns>", activityStartDatePattern, context.GetLocale(), activityEndDatePattern);

            // Workflow rows come first because that builder writes its query results straight into
            // outDom, so its faults must be checked before anything else is added.
            if (workflowTasks == "1")
            {
                sb.Append(GetAssignedWorkflowActivities(inDom, outDom));
                // On any fault nothing further is built; a fault flagged by HasZeroFault is first
                // given the general server fault code so the caller sees a real failure code.
                if (XML.HasAnyFault(outDom))
                {
                    if (XML.HasZeroFault(outDom))
                    {
                        XML.SetFaultCode(outDom, FaultCodes.Aras_GeneralServerFault);
                    }
                    return;
                }
            }
            // outDom is not checked after this builder or the action builder; an empty string is
            // appended and the table is still emitted.
            if (projectTasks == "1")
            {
                sb.Append(GetAssignedProjectActivities(inBasketViewMode, userID, outDom, activityStartDatePattern, activityEndDatePattern));
            }
            if (actionTasks == "1")
            {
                sb.Append(GetAssignedActionItems(inBasketViewMode, userID, outDom));
            }

            sb.Append("</table>");

            // The markup goes in as InnerText, so it is escaped as text inside the response Item
            // rather than nested as child elements.
            XmlElement borders = XML.MakeBordersImplementation(outDom);
            XmlNode result = borders.AppendChild(outDom.CreateElement("Item"));
            result.InnerText = sb.ToString();
            return;
        }

        /// <summary>
        /// Returns row markup for Activity2 items whose state matches the view mode, that belong to
        /// an active project, and are either assigned to or managed by one of the user's
        /// identities. It first maps active project numbers to project rows by SQL, then loads
        /// activities with GetItemConfig, then loads their assignments to fill the Assigned To
        /// column.
        /// </summary>
        private string GetAssignedProjectActivities(string inBasketViewMode, string userID, XmlDocument responseDom, string startDatePattern, string endDatePattern)
        {
            // The identity list is spliced into SQL and into condition='in' values below, so it is
            // used as a ready-made comma list.
            string identitiesList = Aras.Server.Security.Permissions.GetIdentitiesList(Db.InnDatabase, userID);
            string stateList = null;
            // "Both" expands to two states. Any other mode becomes one quoted state with quotes
            // doubled and XML-escaped; for example "Active" becomes "'Active'" and "O'K" becomes
            // "'O''K'".
            if (inBasketViewMode == "Both")
            {
                stateList = "'Pending','Active'";
            }
            else
            {
                stateList = string.Format(System.Globalization.CultureInfo.InvariantCulture, "'{0}'", (inBasketViewMode ?? "").Replace("'", "''").EscapeXml());
            }
            XmlDocument innovatorResultDom = XML.CreateNewXMLDocument();
            XmlDocument innovatorResultDomSecurity = XML.CreateNewXMLDocument();

            string projectNumber = null;
            // Maps a project number to that row's field array; GetValue(0), (1) and (2) later read
            // keyed_name, id and wbs_id in the SELECT order.
            Dictionary<string, Array> projectNumbersCollection = new Dictionary<string, Array>();
            IInnovatorDatabase connection = Db.InnDatabase;
            // Only active projects with a number qualify, which limits project rows to activities
            // of active projects.
            string query = " SELECT keyed_name, id, wbs_id, project_number "
                            + " FROM " + connection.GetTableName("Project") + " WHERE state='Active'"
                            + " AND project_number IS NOT NULL";
            InnovatorDataSet rs = connection.ExecuteSelectCommand(query, null);
            // With no active project there is nothing to match, so the method returns an empty
            // string without setting any fault.
            if (rs.Eof)
            {
                return "";
            }
            // The array is sized to the row count, so a row with an empty number leaves a null
            // slot; that slot turns into '' in the join below.
            string[] projectNumbers = new string[rs.RowsNumber];
            int index = 0;
            while (!rs.Eof)
            {
                projectNumber = Convert.ToString(rs["project_number", ""]);
                if (!string.IsNullOrEmpty(projectNumber))
                {
                    projectNumbers[index] = projectNumber;
                    // If two active projects share a number, the later row overwrites the earlier
                    // one in the map.
                    projectNumbersCollection[projectNumber] = rs.Fields;
                }
                index += 1;
                rs.MoveNext();
            }

            // The query keeps activities in the listed states that are either linked to an
            // assignment held by one of the identities and not Complete, or managed by one of
            // them, and whose proj_num is among the active numbers; numbers P1 and P2 give
            // 'P1','P2'.
            string innovatorQueryString = string.Format(System.Globalization.CultureInfo.InvariantCulture,
                "<Item type='Activity2' action='get'"
                + " select='status,id,proj_num,keyed_name,state,date_start_sched,date_due_sched,locked_by_id,message,managed_by_id'>"
                + "  <state condition='in'>{0}</state>"
                + "  <OR>"
                + "    <id condition='in'>{1}</id>"
                + "    <managed_by_id condition='in'>{2}</managed_by_id>"
                + "  </OR>"
                + "  <proj_num condition='in'>'" + string.Join("','", Array.ConvertAll(projectNumbers, p => (p ?? "").Replace("'", "''").EscapeXml())) + "'</proj_num>"
                + "</Item>", stateList,
                "(SELECT SOURCE_ID FROM " + connection.GetTableName("activity2_assignment") + " WHERE related_id IN ("
                + identitiesList + ") AND STATE != 'Complete')", identitiesList);
            innovatorResultDom.LoadXml(innovatorQueryString);
            // The config-level get writes its response into a separate document, which is then
            // searched with a namespace-tolerant path that accepts a SOAP envelope or no
            // namespace.
            CCO.GetItem.GetItemConfig(innovatorResultDom, innovatorResultDomSecurity);
            var act2Nodes = innovatorResultDomSecurity.SelectNodes(
                "/*[local-name()='Envelope' and "
                + "(namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]"
                + "/*[local-name()='Body' and "
                + "(namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]"
                + "/Result/Item[@type='Activity2']");
            // A nonzero fault is reported with a general server error message and yields no rows;
            // an empty result without a fault simply yields no rows.
            if (XML.HasNonZeroFault(innovatorResultDomSecurity))
            {
                XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, "No items of type Activity2 found");
                return "";
            }
            if (act2Nodes.Count == 0)
            {
                return "";
            }

            string activityStateString = "";
            string activityState = "0";
            // Ids of every returned activity feed the assignment lookup, so one query covers all
            // rows.
            var activityIds = new string[act2Nodes.Count];
            for (var i = 0; i <= act2Nodes.Count - 1; i++)
            {
                System.Xml.XmlElement item = (System.Xml.XmlElement)act2Nodes[i];
                activityIds[i] = XML.GetNodeElement(item, "id");
            }
            XmlDocument queryResultDom = XML.CreateNewXMLDocument();
            // The query document is reused for the assignment lookup, which expands related_id to
            // its keyed_name and keeps only assignments of the user's identities.
            innovatorResultDom.LoadXml("<Item type='Activity2 Assignment' action='get' select='related_id(keyed_name),source_id'>" +
                                       "<source_id condition='in'>'" + string.Join("','", activityIds) + "'</source_id>" +
                                       "<related_id condition='in'>"+identitiesList+"</related_id></Item>");
            CCO.GetItem.GetItemInternal(innovatorResultDom, queryResultDom);
            StringBuilder responseStr = new StringBuilder();

            // row template
            System.Xml.XmlElement td = innovatorResultDom.CreateElement("td");

            // This locale is written onto each date cell, next to the patterns passed in by the
            // caller.
            string locale = I18nSessionContext.Current.GetLocale();
            foreach (System.Xml.XmlElement item in act2Nodes)
            {
                string activityLockedById = XML.GetNodeElement(item, "locked_by_id");
                // Lock type 0 means unlocked, 1 locked by the session user and 2 locked by someone
                // else; the other builders use the same codes and icons.
                if (string.IsNullOrEmpty(activityLockedById))
                {
                    activityState = "0";
                    activityStateString = "";
                }
                else if (activityLockedById == variables.GetUserID())
                {
                    activityState = "1";
                    activityStateString = GetFullPath("LockedByMe.svg", "../images");
                }
                else
                {
                    activityState = "2";
                    activityStateString = GetFullPath("LockedByOthers.svg", "../images");
                }

                Array projectData = null;

                projectNumber = XML.GetNodeElement(item, "proj_num");
                // Activities whose project number is not in the active-project map are skipped
                // without a row.
                if (!string.IsNullOrEmpty(projectNumber) && projectNumbersCollection.TryGetValue(projectNumber, out projectData))
                {
                    string assignedTo = "";
                    // The first matching assignment of this activity supplies the identity name
                    // shown; when there is none, the managed_by identity is looked up in the
                    // cache.
                    System.Xml.XmlElement assignedToXE = (System.Xml.XmlElement)queryResultDom.SelectSingleNode(
                        "/*[local-name()='Envelope' and "
                        + "(namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]"
                        + "/*[local-name()='Body' and "
                        + "(namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]"
                        + "/Result/Item[@type='Activity2 Assignment' and source_id='"
                            + XML.GetNodeElement(item, "id") + "']/related_id/Item[@type='Identity']/keyed_name");
                    if (assignedToXE != null)
                    {
                        assignedTo = assignedToXE.InnerText;
                    }
                    else
                    {
                        if (item.SelectSingleNode("managed_by_id") != null)
                        {
                            IdentityInfo identityInfo = cache.GetIdentityInfoFromCache(CriteriaType.Id, item.SelectSingleNode("managed_by_id").InnerText);
                            assignedTo = Convert.ToString(identityInfo == null ? "" : identityInfo.KeyedName);
                        }
                    }

                    responseStr.Append(string.Format(System.Globalization.CultureInfo.InvariantCulture, "<tr id='{0}'>", item.GetAttribute("id")));
                    responseStr.Append(string.Format(System.Globalization.CultureInfo.InvariantCulture, "<td><![CDATA[<img align='center' src='{0}' />]]></td>", activityStateString));
                    responseStr.AppendFormat("<td><![CDATA[<img align='center' src='{0}' />]]></td>", GetFullPath("InBasketProject.svg", "../images"));
                    // Setting InnerText lets the XML writer escape names and messages, unlike the
                    // CDATA cells the other builders build by hand.
                    td.InnerText = Convert.ToString(projectData.GetValue(0));// name
                    responseStr.Append(td.OuterXml);
                    td.RemoveAll();
                    td.InnerText = XML.GetNodeElement(item, "keyed_name");
                    responseStr.Append(td.OuterXml);
                    td.RemoveAll();
                    td.InnerText = XML.GetNodeElement(item, "state");
                    responseStr.Append(td.OuterXml);
                    td.RemoveAll();
                    // Date cells carry their own type, input format and locale, and take their
                    // background colour from the activity status value.
                    td.SetAttribute("type", "", "Date");
                    td.SetAttribute("inputformat", "", startDatePattern);
                    td.SetAttribute("locale", "", locale);
                    td.InnerText = XML.GetNodeElement(item, "date_start_sched");
                    td.SetAttribute("bgColor", XML.GetNodeElement(item, "status"));
                    responseStr.Append(td.OuterXml);
                    td.RemoveAll();
                    td.SetAttribute("type", "", "Date");
                    td.SetAttribute("inputformat", "", endDatePattern);
                    td.SetAttribute("locale", "", locale);
                    td.InnerText = XML.GetNodeElement(item, "date_due_sched");
                    td.SetAttribute("bgColor", XML.GetNodeElement(item, "status"));
                    responseStr.Append(td.OuterXml);
                    td.RemoveAll();
                    td.InnerText = XML.GetNodeElement(item, "message");
                    responseStr.Append(td.OuterXml);
                    td.RemoveAll();
                    td.InnerText = assignedTo;
                    responseStr.Append(td.OuterXml);
                    td.RemoveAll();
                    responseStr.Append("<userdata key=\"assignmentType\" value=\"project\" />");
                    // projectID and wbsID come from slots 1 and 2 of the project row, matching the
                    // id and wbs_id columns of the SQL select.
                    responseStr.Append("<userdata key=\"projectID\"      value=\"" + Convert.ToString(projectData.GetValue(1)) + "\" />");
                    // Project rows have no assignment id; the empty value keeps the same userdata
                    // keys present as on workflow rows.
                    responseStr.Append("<userdata key=\"assignmentID\"   value=\"\" />");
                    responseStr.Append("<userdata key=\"lockType\"       value=\"" + activityState + "\" />");
                    responseStr.Append("<userdata key=\"activityID\"     value=\"" + item.GetAttribute("id") + "\" />");
                    responseStr.Append("<userdata key=\"activityType\"	value=\"Activity2\" />");
                    responseStr.Append("<userdata key=\"wbsID\"					value=\"" + Convert.ToString(projectData.GetValue(2)) + "\" />");
                    responseStr.Append("</tr>");
                }
            }
            return responseStr.ToString();
        }

        /// <summary>
        /// Returns row markup for FMEA Action items owned by the user's identities in the requested
        /// states and still lacking an actual milestone date. Each such action is traced through
        /// the relationship tables to its owning DFMEA, or failing that its Process Planner, and a
        /// row is written only when one of them is found.
        /// </summary>
        private string GetAssignedActionItems(string inBasketViewMode, string userID, XmlDocument responseDom)
        {
            IOMConnection connection = new IOMConnection(CCO);
            Innovator innov = new Innovator(connection);
            IInnovatorDatabase db = Db.InnDatabase;

            string identitiesList = Aras.Server.Security.Permissions.GetIdentitiesList(db, userID);
            Item action_Search = innov.newItem("FMEA Action", "get");

            // The whole identity list is set as one property value with an "in" condition, so it
            // must already be a comma-separated quoted list.
            action_Search.setProperty("owned_by_id", identitiesList);
            action_Search.setPropertyCondition("owned_by_id", "in");

            action_Search.setAttribute("select", "id, owned_by_id, locked_by_id, keyed_name, state, created_on, milestone_due_date, milestone_comment, milestone_name, milestone_actual_date");
            // "Both" uses an "in" condition over two states; any other mode is matched as a plain
            // state value.
            if (inBasketViewMode == "Both")
            {
                action_Search.setProperty("state", "'Pending', 'Active'");
                action_Search.setPropertyAttribute("state", "condition", "in");
            }
            else
            {
                action_Search.setProperty("state", inBasketViewMode);
            }
            action_Search = action_Search.apply();

            // An error that also counts as empty, such as a "no items" result, is treated as no
            // rows rather than as a failure.
            if (action_Search.isError() && !action_Search.isEmpty())
            {
                XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, action_Search.getErrorString());
                return "";
            }

            StringBuilder responseStr = new StringBuilder();
            string actionStateString = "";
            string keyed_name = "";
            string source_id = "";
            string source_type = "";
            string part_number = "";

            InnovatorDataSet rs = null;
            int count = action_Search.getItemCount();
            for (int i = 0; i <= count - 1; i++)
            {
                Item item = action_Search.getItemByIndex(i);
                // The source fields are cleared for each action so that a failed lookup does not
                // reuse the previous action's source.
                source_type = "";
                source_id = "";
                part_number = "";

                // getProperty returns null when the property is absent, so only actions with no
                // actual milestone date are listed.
                if (item.getProperty("milestone_actual_date") == null)
                {
                    IInnovatorDatabase connection1 = Db.InnDatabase;

                    // FIRST CHECK THAT THE ACTION IS ASSOCIATED WITH A DFMEA
                    string dfmea = connection1.GetTableName("DFMEA");

                    // THE QUERY BELOW IS USED TO FIND WHAT DFMEA IS ASSOCIATED WITH THE PARTICULAR ACTION
                    string dfmeaQuery = "SELECT "
                            + dfmea + ".[ID], "
                            + dfmea + ".[KEYED_NAME], " + dfmea + ".[PART], " + dfmea + ".[PART_FAMILY] FROM " + dfmea + ", "
                            + connection1.GetTableName("DFMEA_DFMEA_Item") + ", " + connection1.GetTableName("DFMEA_Item_DFMEA_Function") + ", "
                            + connection1.GetTableName("DFMEA_Function_Characteristic") + ", " + connection1.GetTableName("Char_FMEA_Failure_Mode") + ", "
                            + connection1.GetTableName("FMEA_Failure_Mode_FMEA_Cause") + ", " + connection1.GetTableName("FMEA_Cause_FMEA_Control") + ", "
                            + connection1.GetTableName("FMEA_Control_FMEA_Action") + "  WHERE " + connection1.GetTableName("DFMEA") + ".[ID]                               =   "
                            + connection1.GetTableName("DFMEA_DFMEA_Item") + ".[SOURCE_ID] AND " + connection1.GetTableName("DFMEA_DFMEA_Item") + ".[RELATED_ID]            =   "
                            + connection1.GetTableName("DFMEA_Item_DFMEA_Function") + ".[SOURCE_ID] AND " + connection1.GetTableName("DFMEA_Item_DFMEA_Function") + ".[RELATED_ID]   =   "
                            + connection1.GetTableName("DFMEA_Function_Characteristic") + ".[SOURCE_ID] AND " + connection1.GetTableName("DFMEA_Function_Characteristic") + ".[ID]       =   "
                            + connection1.GetTableName("Char_FMEA_Failure_Mode") + ".[SOURCE_ID] AND " + connection1.GetTableName("Char_FMEA_Failure_Mode") + ".[RELATED_ID]      =   "
                            + connection1.GetTableName("FMEA_Failure_Mode_FMEA_Cause") + ".[SOURCE_ID] AND " + connection1.GetTableName("FMEA_Failure_Mode_FMEA_Cause") + ".[RELATED_ID]=   "
                            + connection1.GetTableName("FMEA_Cause_FMEA_Control") + ".[SOURCE_ID] AND " + connection1.GetTableName("FMEA_Cause_FMEA_Control") + ".[RELATED_ID]     =   "
                            + connection1.GetTableName("FMEA_Control_FMEA_Action") + ".[SOURCE_ID] AND " + connection1.GetTableName("FMEA_Control_FMEA_Action") + ".[RELATED_ID]    =   @id";
                    // The action id is bound as a parameter, so only table names are concatenated
                    // into the join text.
                    InnovatorDBCommandParameterCollection cParams = new InnovatorDBCommandParameterCollection();
                    cParams.Add("@id", InnovatorDataType.item_, item.getID());
                    rs = db.ExecuteSelectCommand(dfmeaQuery, cParams);
                    // Only the first matching DFMEA is used when the join returns more than one
                    // row.
                    if (!rs.Eof)
                    {
                        keyed_name = Convert.ToString(rs["keyed_name"]);
                        source_id = Convert.ToString(rs["id"]);
                        source_type = "DFMEA";

                        // A part takes precedence over a part family; part_number holds an id at
                        // this point, not a display number.
                        if (!rs.IsNull("part"))
                        {
                            part_number = Convert.ToString(rs["part"]);
                        }
                        else if (!rs.IsNull("part_family"))
                        {
                            part_number = Convert.ToString(rs["part_family"]);
                        }
                    }
                    else
                    {
                        // NEXT CHECK THAT THE ACTION IS ASSOCIATED WITH A PROCESS PLANNER
                        string pp = connection1.GetTableName("Process_Planner");
                        // The same join chain is followed from a Process Planner through
                        // operations and characteristics down to the action. The final condition,
                        // built from sqlNull over fmea_doc_original and the planner id, ties the
                        // match to the action's fmea_doc_original field.
                        string pPlannerQuery = "SELECT "
                                + pp + ".[ID], "
                                + pp + ".[KEYED_NAME], " + pp + ".[PART], " + pp + ".[PART_FAMILY] FROM " + pp + ", "
                                + connection1.GetTableName("Process_Planner_MPP") + ", " + connection1.GetTableName("MProcess_Planner") + ", "
                                + connection1.GetTableName("MProcess_Planner_Operation") + ", " + connection1.GetTableName("Operation") + ", "
                                + connection1.GetTableName("Operation_Characteristic") + ", " + connection1.GetTableName("Operation_Char_Failure_Mode") + ", "
                                + connection1.GetTableName("FMEA_Failure_Mode_FMEA_Cause") + ", "
                                + connection1.GetTableName("FMEA_Cause_FMEA_Control") + ", " + connection1.GetTableName("FMEA_Control_FMEA_Action") + ", " + connection1.GetTableName("FMEA_Action") + " WHERE "
                                + connection1.GetTableName("Process_Planner") + ".[ID]                     =" + connection1.GetTableName("Process_Planner_MPP") + ".[SOURCE_ID] AND "
                                + connection1.GetTableName("Process_Planner_MPP") + ".[RELATED_ID]         =" + connection1.GetTableName("MProcess_Planner") + ".[ID] AND "
                                + connection1.GetTableName("MProcess_Planner") + ".[ID]                    =" + connection1.GetTableName("MProcess_Planner_Operation") + ".[SOURCE_ID] AND "
                                + connection1.GetTableName("MProcess_Planner_Operation") + ".[RELATED_ID]  =" + connection1.GetTableName("Operation") + ".[ID] AND "
                                + connection1.GetTableName("Operation") + ".[ID]                           =" + connection1.GetTableName("Operation_Characteristic") + ".[SOURCE_ID] AND "
                                + connection1.GetTableName("Operation_Characteristic") + ".[ID]            =" + connection1.GetTableName("Operation_Char_Failure_Mode") + ".[SOURCE_ID] AND "
                                + connection1.GetTableName("Operation_Char_Failure_Mode") + ".[RELATED_ID] =" + connection1.GetTableName("FMEA_Failure_Mode_FMEA_Cause") + ".[SOURCE_ID] AND "
                                + connection1.GetTableName("FMEA_Failure_Mode_FMEA_Cause") + ".[RELATED_ID]=" + connection1.GetTableName("FMEA_Cause_FMEA_Control") + ".[SOURCE_ID] AND "
                                + connection1.GetTableName("FMEA_Cause_FMEA_Control") + ".[RELATED_ID]     =" + connection1.GetTableName("FMEA_Control_FMEA_Action") + ".[SOURCE_ID] AND "
                                + connection1.GetTableName("FMEA_Control_FMEA_Action") + ".[RELATED_ID]    =" + connection1.GetTableName("FMEA_Action") + ".[ID] AND "
                                + connection1.GetTableName("FMEA_Action") + ".[ID]                         =   @id AND " + connection1.sqlNull() + "(" + connection1.GetTableName("FMEA_Action") + ".[fmea_doc_original], "
                                + pp + ".[ID]) = " + pp + ".[ID]";
                        // The parameter collection is cleared and refilled so the second query
                        // binds @id only once.
                        cParams.Clear();
                        cParams.Add("@id", InnovatorDataType.item_, item.getID());
                        rs = db.ExecuteSelectCommand(pPlannerQuery, cParams);
                        if (!rs.Eof)
                        {
                            keyed_name = Convert.ToString(rs["keyed_name"]);
                            source_id = Convert.ToString(rs["id"]);
                            source_type = "Process Planner";

                            if (!rs.IsNull("part"))
                            {
                                part_number = Convert.ToString(rs["part"]);
                            }
                            else if (!rs.IsNull("part_family"))
                            {
                                part_number = Convert.ToString(rs["part_family"]);
                            }
                        }
                    }

                    // The stored id is resolved first as a Part, then as a Part Family; when both
                    // lookups are empty the raw id stays in part_number.
                    if (part_number.Length > 0)
                    {
                        Item part_search = innov.newItem("Part", "get");
                        part_search.setProperty("id", part_number);
                        part_search.setAttribute("select", "item_number");
                        part_search = part_search.apply();

                        if (part_search.isEmpty())
                        {
                            part_search = innov.newItem("Part Family", "get");
                            part_search.setProperty("id", part_number);
                            part_search.setAttribute("select", "item_number");
                            part_search = part_search.apply();
                        }
                        if (!part_search.isEmpty())
                        {
                            part_number = part_search.getProperty("item_number");
                        }
                    }

                    // A row is written when either the DFMEA or the Process Planner lookup set a
                    // source.
                    if (!(string.IsNullOrEmpty(source_id)) || !(string.IsNullOrEmpty(source_type)))
                    {
                        string actionLockedById = item.getProperty("locked_by_id");
                        // Unlike the project builder, the action lock check compares with an empty
                        // string and sets no numeric lock type.
                        if (actionLockedById == "")
                        {
                            actionStateString = "";
                        }
                        else if (actionLockedById == variables.GetUserID())
                        {
                            actionStateString = GetFullPath("LockedByMe.svg", "../images");
                        }
                        else
                        {
                            actionStateString = GetFullPath("LockedByOthers.svg", "../images");
                        }

                        responseStr.Append("<tr id='" + item.getID() + "'>");
                        responseStr.Append("<td><![CDATA[<img align='center' src='" + actionStateString + "' />]]></td>");
                        responseStr.AppendFormat("<td><![CDATA[<img align='center' src='{0}' />]]></td>", GetFullPath("InBasketAction.svg", "../images"));
                        responseStr.Append("<td><![CDATA[" + keyed_name + "]]></td>");
                        // keyed_name values that merely repeat the item id are shown blank.
                        responseStr.Append("<td><![CDATA[" + checkKeyedName(item.getProperty("keyed_name"), item.getProperty("id")) + "]]></td>");
                        responseStr.Append("<td><![CDATA[" + item.getProperty("state") + "]]></td>");
                        responseStr.Append("<td><![CDATA[" + item.getProperty("created_on") + "]]></td>");
                        responseStr.Append("<td><![CDATA[" + item.getProperty("milestone_due_date") + "]]></td>");
                        // Action rows leave the Instructions column empty.
                        responseStr.Append("<td><![CDATA[]]></td>");

                        // The owner's keyed name comes from the identity cache, with an empty cell
                        // when the identity is not cached.
                        IdentityInfo ownerIdentity = cache.GetIdentityInfoFromCache(CriteriaType.Id, item.getProperty("owned_by_id"));
                        responseStr.Append("<td><![CDATA[" + Convert.ToString(ownerIdentity == null ? "" : ownerIdentity.KeyedName) + "]]></td>");
                        
                        // Free-text userdata values are XML-escaped because they are written into
                        // attribute values by concatenation.
                        responseStr.Append("<userdata key=\"actionSourceName\"   value=\"" + keyed_name.EscapeXml() + "\" />");
                        responseStr.Append("<userdata key=\"actionSourceType\"   value=\"" + source_type + "\" />");
                        responseStr.Append("<userdata key=\"actionSourceID\"     value=\"" + source_id + "\" />");
                        responseStr.Append("<userdata key=\"assignmentType\"     value=\"action\" />");
                        responseStr.Append("<userdata key=\"itemComments\"       value=\"" + item.getProperty("milestone_comment").EscapeXml() + "\" />");
                        responseStr.Append("<userdata key=\"itemName\"           value=\"" + item.getProperty("milestone_name").EscapeXml() + "\" />");
                        responseStr.Append("<userdata key=\"lockedBy\"           value=\"" + actionLockedById + "\" />");
                        responseStr.Append("<userdata key=\"attachedID\"         value=\"" + item.getID() + "\" />");
                        responseStr.Append("<userdata key=\"part_number\"        value=\"" + part_number.EscapeXml() + "\" />");
                        responseStr.Append("<userdata key=\"due_date\"           value=\"" + item.getProperty("milestone_due_date") + "\" />");

                        responseStr.Append("</tr>");
                    }
                }
            }
            return responseStr.ToString();
        }

        /// <summary>
        /// Returns an empty string only when the keyed name is exactly 32 characters and equals the
        /// id by ordinal comparison. For example, a keyed name equal to its own 32-character id
        /// gives "", while "Pump Seal" is returned unchanged.
        /// </summary>
        private static string checkKeyedName(string keyed_name, string id)
        {
            if (keyed_name.Length == 32)
            {
                if (String.Equals(keyed_name, id, StringComparison.Ordinal))
                {
                    return "";
                }
                else
                {
                    return keyed_name;
                }
            }
            return keyed_name;
        }


        /// <summary>
        /// Runs the workflow service, which writes the assigned activities into outDom, then reads
        /// them back to build rows; any fault leaves no rows and stays in outDom for the caller to
        /// check.
        /// </summary>
        private string GetAssignedWorkflowActivities(XmlDocument inDom, XmlDocument outDom)
        {
            this.CCO.Workflow.GetAssignedActivities_Internal(inDom, outDom, true);
            if (XML.HasAnyFault(outDom))
            {
                return "";
            }

            StringBuilder sb = new StringBuilder();
            // Rows follow the order of the Activity items in the service result.
            XmlNodeList activityList = outDom.SelectNodes("//Result/Item[@type='Activity']");
            int count = activityList.Count;
            for (int i = 0; i <= count - 1; i++)
            {
                XmlElement activity = (XmlElement)activityList.Item(i);
                XmlNode activityState = activity.SelectSingleNode("state");
                XmlNode activityId = activity.SelectSingleNode("id");
                XmlNode assignmentId = activity.SelectSingleNode("assignmentID");
                XmlNode assignee = activity.SelectSingleNode("assignee");
                // The lock owner is read from the locked_by_id attribute of the assignmentID node,
                // so locks are tracked per assignment rather than per activity.
                XmlNode assignment_locked_by_id = activity.SelectSingleNode("assignmentID/@locked_by_id");
                // A label is used unless it is flagged null; otherwise the activity name is shown.
                XmlNode activityLabel = activity.SelectSingleNode("label[not(@is_null) or @is_null='0']");
                if (activityLabel == null)
                {
                    activityLabel = activity.SelectSingleNode("name");
                }
                XmlNode activityMessage = activity.SelectSingleNode("message");
                XmlNode startDate = activity.SelectSingleNode("active_date");
                // Each activity is expected to carry its Workflow Process item, which provides the
                // process name and the attached item details.
                XmlNode parentProcess = activity.SelectSingleNode("WorkflowProcess/Item[@type='Workflow Process']");
                XmlNode processName = parentProcess.SelectSingleNode("name");

                string workflowActivityState = "";
                string workflowActivityLockType = "0";
                if (assignment_locked_by_id.InnerText == "")
                {
                    workflowActivityLockType = "0";
                    workflowActivityState = "";
                }
                else if (assignment_locked_by_id.InnerText == variables.GetUserID())
                {
                    workflowActivityLockType = "1";
                    workflowActivityState = GetFullPath("LockedByMe.svg", "../images");
                }
                else
                {
                    workflowActivityLockType = "2";
                    workflowActivityState = GetFullPath("LockedByOthers.svg", "../images");
                }

                // The row id joins activity and assignment ids with a colon, for example "A1:B2",
                // so two assignments of one activity get distinct rows.
                sb.Append("<tr id='" + activityId.InnerText + ":" + assignmentId.InnerText + "'>");
                sb.Append("<td><![CDATA[<img align='center' src='" + workflowActivityState + "' />]]></td>");
                sb.AppendFormat("<td><![CDATA[<img align='center' src='{0}' />]]></td>", GetFullPath("InBasketWorkflow.svg", "../images"));
                sb.Append("<td><![CDATA[" + processName.InnerText + "]]></td>");
                // InnerXml is used for the label, so any markup inside it is copied into the CDATA
                // cell as is.
                sb.Append("<td><![CDATA[" + activityLabel.InnerXml + "]]></td>");
                sb.Append("<td><![CDATA[" + activityState.InnerText + "]]></td>");
                sb.Append("<td><![CDATA[");
                // A missing active date shows "n/a" in the Start Date column.
                if (startDate == null)
                {
                    sb.Append("n/a");
                }
                else
                {
                    sb.Append(startDate.InnerText);
                }
                sb.Append("]]></td>");
                // Workflow rows leave the End Date column empty.
                sb.Append("<td><![CDATA[]]></td>");
                sb.Append("<td><![CDATA[");
                if (activityMessage == null)
                {
                    sb.Append("");
                }
                else
                {
                    sb.Append(activityMessage.InnerText);
                }
                sb.Append("]]></td>");
                sb.Append("<td><![CDATA[");
                if (assignee == null)
                {
                    sb.Append("");
                }
                else
                {
                    sb.Append(assignee.InnerText);
                }
                sb.Append("]]></td>");

                // These userdata keys carry the assignment, lock type, refuse and delegate rights,
                // and the attached item and process ids for this row.
                sb.Append("<userdata key=\"assignmentType\"     value=\"workflow\" />");
                sb.Append("<userdata key=\"assignmentID\"       value=\"" + assignmentId.InnerText + "\" />");
                sb.Append("<userdata key=\"lockType\"           value=\"" + workflowActivityLockType + "\" />");
                sb.Append("<userdata key=\"can_refuse\"         value=\"" + activity.SelectSingleNode("can_refuse").InnerText + "\" />");
                sb.Append("<userdata key=\"can_delegate\"       value=\"" + activity.SelectSingleNode("can_delegate").InnerText + "\" />");
                sb.Append("<userdata key=\"attachedId\"         value=\"" + parentProcess.SelectSingleNode("attached_id").InnerText + "\" />");
                sb.Append("<userdata key=\"attachedTypeId\"     value=\"" + parentProcess.SelectSingleNode("attached_type_id").InnerText + "\" />");
                sb.Append("<userdata key=\"attachedType\"       value=\"" + parentProcess.SelectSingleNode("attached_type_name").InnerText + "\" />");
                sb.Append("<userdata key=\"workflowProcessId\"  value=\"" + parentProcess.Attributes.GetNamedItem("id").InnerText + "\" />");

                sb.Append("</tr>");
            }
            return sb.ToString();
        }

        /// <summary>
        /// Joins a folder and file with "/"; for example "LockedByMe.svg" in "../images" gives
        /// "../images/LockedByMe.svg".
        /// </summary>
        private static string GetFullPath(string imagePath, string imageFolder)
        {
            return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}/{1}", imageFolder, imagePath);
        }
    }
}
