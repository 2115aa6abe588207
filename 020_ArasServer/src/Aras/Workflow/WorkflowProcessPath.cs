/*
 * Loads one Workflow Process Path row into read-only fields, then either runs the path or copies
 * it between activities. RunThroughPathList calls RunThroughPath for each path in a list.
 * RunThroughPath runs the path's PRE methods, asks the workflow to complete the path, then runs
 * its POST methods. GetWorkflowProcessPathMethods supplies the names of those methods in sequence
 * order. Clone copies the path item, with its PRE and POST relationships, onto new source and
 * related activities. CloneWithPermissionsFaked wraps Clone in a temporary swap of the source
 * activity's permission to the Activity type default.
 */
using System;
using System.Collections.Generic;
using Aras.Server.Core;
using Aras.VisualBasic.CompilerServices;

using System.Xml;

namespace Aras.Workflow
{
    //------------------------------------------------------------------------------
    //   WorkflowProcessPath
    //------------------------------------------------------------------------------
    public class WorkflowProcessPath
    {
        // All members are private in purpose. This class is a read only class.
        // All static members are for internal needs only and not for public use.
        private readonly string _id;
        private readonly string _name;
        private readonly string _sourceId;
        /// <summary>
        /// The source and related ids are kept as strings; RunPathMethods passes RelatedId to each
        /// path method as the id of an Activity item.
        /// </summary>
        private readonly string _relatedId;
        private readonly bool _isDefault;
        private readonly bool _isComplete;
        private readonly bool _isOverride;

        //--------------------------------------------
        internal WorkflowProcessPath(IInnovatorDataSet rs)
        {
            this._id = Conversions.ToString(rs["id"]);
            this._name = Conversions.ToString(rs["name"]);
            this._sourceId = Conversions.ToString(rs["source_id"]);
            this._relatedId = Conversions.ToString(rs["related_id"]);
            // The flag columns are read through the indexer overload that takes false as its
            // second argument, and Conversions.ToBoolean turns each value into a bool.
            this._isDefault = Conversions.ToBoolean(rs["is_default", false]);
            this._isComplete = Conversions.ToBoolean(rs["is_complete", false]);
            this._isOverride = Conversions.ToBoolean(rs["is_override", false]);
        }

        //--------------------------------------------
        internal string Id { get { return this._id; } }

        //--------------------------------------------
        public string Name { get { return this._name; } }

        //--------------------------------------------
        internal string SourceId { get { return this._sourceId; } }

        //--------------------------------------------
        internal string RelatedId { get { return this._relatedId; } }

        //--------------------------------------------
        internal bool IsDefault { get { return this._isDefault; } }

        //--------------------------------------------
        internal bool IsComplete { get { return this._isComplete; } }

        //--------------------------------------------
        internal bool IsOverride { get { return this._isOverride; } }

        

        //------------------------------------------------------
        // FilterDefaultPaths
        //------------------------------------------------------
        static internal List<WorkflowProcessPath> FilterDefaultPaths(WorkflowProcessPath[] pathList)
        {
            // A new list is always returned, empty when pathList is null, and the paths it holds
            // stay in input order.
            List<WorkflowProcessPath> defPathList = new List<WorkflowProcessPath>();

            if (pathList != null)
            {
                WorkflowProcessPath curPath = null;
                int curPathIndex = 0;
                for (curPathIndex = 0; curPathIndex <= pathList.Length - 1; curPathIndex += 1)
                {
                    curPath = pathList[curPathIndex];
                    if (curPath.IsDefault)
                    {
                        defPathList.Add(curPath);
                    }
                }
            }
            return defPathList;
        }


        //------------------------------------------------------
        // FilterDefaultPaths
        //------------------------------------------------------
        static internal List<WorkflowProcessPath> FilterDefaultPaths(List<WorkflowProcessPath> pathList)
        {
            // pathList must not be null here, since ToArray is called on it directly before the
            // array overload does its null check.
            return FilterDefaultPaths(pathList.ToArray());
        }

        //------------------------------------------------------
        // RunThroughPathList
        //------------------------------------------------------
        static internal void RunThroughPathList(IInnovatorDatabase innovatorDatabase, Aras.Server.Core.Workflow workflow, ApplyItemProxy applyItem, List<WorkflowProcessPath> pathList)
        //------------------------------------------------------
        {
            // A null list does nothing; paths run one after another in list order, and an
            // exception from any path stops the paths after it.
            if (pathList != null)
            {
                WorkflowProcessPath curPath = null;
                int curPathIndex = 0;
                for (curPathIndex = 0; curPathIndex <= pathList.Count - 1; curPathIndex += 1)
                {
                    curPath = pathList[curPathIndex];
                    curPath.RunThroughPath(innovatorDatabase, workflow, applyItem);
                }
            }
        }

        //------------------------------------------------------
        // RunThroughPath
        //------------------------------------------------------
        internal void RunThroughPath(IInnovatorDatabase innovatorDatabase, Aras.Server.Core.Workflow workflow, ApplyItemProxy applyItem)
        //------------------------------------------------------
        {
            // Order matters: PRE methods run before the path is marked complete and POST methods
            // run after it, so an exception from a PRE method leaves the path uncompleted.
            this.RunPathMethods(innovatorDatabase, applyItem, TypeOfWorkflowMapPathMethod.Pre);
            // CompletePaths takes an array of ids, here holding only this path's id.
            workflow.CompletePaths(new string[] { this.Id });
            this.RunPathMethods(innovatorDatabase, applyItem, TypeOfWorkflowMapPathMethod.Post);
        }


        //--------------------------------------------------------------------------
        private void RunPathMethods(IInnovatorDatabase innovatorDatabase, ApplyItemProxy applyItem, TypeOfWorkflowMapPathMethod methodType)
        //--------------------------------------------------------------------------
        {
            // Fetches the method names linked to this path for the given kind, PRE or POST,
            // already in sequence order.
            InnovatorDataSet workflowProcessPathMethods = this.GetWorkflowProcessPathMethods(innovatorDatabase, methodType);

            // With no linked methods, this returns before any XML documents are built.
            if (workflowProcessPathMethods.Eof)
            {
                return;
            }

            // Both documents are reused for every method: oDom is reloaded on each pass, and
            // oResDom is handed over again as the result holder.
            XmlDocument oDom = XML.CreateNewXMLDocument();
            XmlDocument oResDom = XML.CreateNewXMLDocument();

            while (!workflowProcessPathMethods.Eof)
            {
                string strMethodName = Conversions.ToString(workflowProcessPathMethods["name"]);
                // Each method gets an Activity item whose id is this path's RelatedId, the
                // activity on the related side of the path.
                oDom.LoadXml("<Item type='Activity' id='" + this.RelatedId + "'/>");

                // The loop throws only when the call returns false and the result holds a non-zero
                // fault; a false return without such a fault moves on to the next method.
                if (!applyItem.ExecuteMethodByNameInternal(oDom, oResDom, strMethodName) &&
                   XML.HasNonZeroFault(oResDom))
                {
                    throw new InnovatorServerException(oResDom);
                }
                workflowProcessPathMethods.MoveNext();
            }
        }

        //--------------------------------------------------------------------------
        internal InnovatorDataSet GetWorkflowProcessPathMethods(IInnovatorDatabase innDatabase, TypeOfWorkflowMapPathMethod methodType)
        //--------------------------------------------------------------------------
        {
            string extenstion = null;
            // Pre selects the WORKFLOW_PROCESS_PATH_PRE table and Post selects
            // WORKFLOW_PROCESS_PATH_POST; any other value throws ArgumentOutOfRangeException
            // before any SQL is built.
            if (methodType == TypeOfWorkflowMapPathMethod.Post)
            {
                extenstion = "POST";
            }
            else if (methodType == TypeOfWorkflowMapPathMethod.Pre)
            {
                extenstion = "PRE";
            }
            else
            {
                throw new ArgumentOutOfRangeException("methodType");
            }

            // Joins the relationship table to METHOD to get the names of the methods attached to
            // this path, ordered by the relationship's SEQUENCE. Table names come from
            // GetTableName, while the path id is bound as a parameter.
            string sql = @"SELECT [mt].[NAME] AS NAME 
FROM   " + innDatabase.GetTableName("WORKFLOW_PROCESS_PATH_" + extenstion) + @" AS [pt], 
       " + innDatabase.GetTableName("METHOD") + @" AS [mt] 
WHERE  [pt].[SOURCE_ID] = @path_id 
       AND [mt].[ID] = [pt].[RELATED_ID] 
ORDER  BY [pt].[SEQUENCE] ";

            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@path_id", InnovatorDataType.item_, this.Id);
            return innDatabase.ExecuteSelectCommand(sql, parameters);
        }

        //--------------------------------------------
        //--------------------------------------------
        internal string Clone(CallContext cco, string sourceActivityId, string relatedActivityId)
        {
            // Reads all selectable properties of this path from the database by its id, using the
            // cached Workflow Process Path item type.
            ItemTypeInfo iteminfo = cco.Cache.GetItemTypeFromCache(CriteriaType.StringName, "Workflow Process Path");
            InnovatorDataSet prds = DB.GetItemInfoFromDatabase(cco.DB.InnDatabase, cco.ErrorLookup, iteminfo, iteminfo.GetPropertyNamesForSelectAll(cco.Cache).Split(Convert.ToChar(',', System.Globalization.CultureInfo.InvariantCulture)), new ItemCriteria(cco.ErrorLookup, "id", new string[] { Id }));
            XmlDocument oNewProcessPathDom = XML.CreateNewXMLDocument();
            // CreateNewItem builds the new item node; its id attribute is read back because it is
            // the id this method returns.
            XmlElement newPathNode = cco.XML.CreateNewItem(iteminfo, oNewProcessPathDom);
            string pathId = newPathNode.GetAttribute("id");
            string origPathId = Conversions.ToString(prds["id"]);

            // After the non-system properties are copied, sort_order is set from the original row
            // and is_complete is reset to 0, so the copy starts unfinished. Source and related are
            // then pointed at the given activities.
            cco.Workflow.FillNodeWithNonSystemProps(prds, iteminfo, newPathNode);

            XML.SetItemProperty(newPathNode, "sort_order", Conversions.ToString(prds["sort_order"]));
            XML.SetItemProperty(newPathNode, "is_complete", "0");

            XML.SetItemProperty(newPathNode, "source_id", sourceActivityId);
            XML.SetItemProperty(newPathNode, "related_id", relatedActivityId);

            XML.RemoveItemProperty(newPathNode, "act_permission_id");

            // The PRE and POST method relationships of the original path are copied under the new
            // node, so the clone runs the same methods as the original.
            cco.Workflow.CopyRelationshipsFromTemplate(newPathNode, origPathId, cco.Cache.GetItemTypeFromCache(CriteriaType.StringName, "Workflow Process Path Pre"), "Workflow Process Path Pre", "");
            cco.Workflow.CopyRelationshipsFromTemplate(newPathNode, origPathId, cco.Cache.GetItemTypeFromCache(CriteriaType.StringName, "Workflow Process Path Post"), "Workflow Process Path Post", "");

            XmlDocument oResDom = XML.CreateNewXMLDocument();
            // The node and its copied relationships are added in one AddItemImpl call; a non-zero
            // fault throws, and then no id is returned.
            cco.AddItem.AddItemImpl(oNewProcessPathDom, oResDom);
            if (XML.HasNonZeroFault(oResDom))
            {
                throw new InnovatorServerException(oResDom);
            }
            return pathId;
        }

        //--------------------------------------------
        internal string CloneWithPermissionsFaked(CallContext cco, string sourceActivityId, string relatedActivityId)
        //--------------------------------------------
        {
            string newPathId = null;
            InnovatorDatabase innDb = cco.DB.InnDatabase;
            ItemTypeInfo activityItemType = cco.Cache.GetItemTypeFromCache(CriteriaType.StringName, "Activity");
            //activityType has an alias; thus, its table can't be found for ExecuteSQL to succeed
            string activityTable = innDb.GetTableName(activityItemType);
            // The Activity item type's default permission, which the source activity carries while
            // the clone is made.
            string defPermId = activityItemType.Default_permission_id;

            // Reads the source activity's current permission_id so it can be compared with the
            // default and restored later.
            string sql = @"SELECT permission_id 
        FROM   " + activityTable + @"WHERE  id = @id";
            InnovatorDBCommandParameterCollection parms = new InnovatorDBCommandParameterCollection();
            parms.Add("@id", InnovatorDataType.item_, sourceActivityId);

            InnovatorDataSet ds = innDb.ExecuteSelectCommand(sql, parms);
            if (ds != null)
            {
                string origPermId = Conversions.ToString(ds["permission_id"]);
                // The swap happens only when the two ids differ under a case-sensitive compare;
                // when they are equal, no UPDATE runs and Clone is called directly.
                bool fFakePermission = Operators.CompareString(origPermId, defPermId, false) != 0;
                try
                {
                    if (fFakePermission)
                    {
                        sql = "UPDATE " + activityTable + " SET [permission_id]=@permission_id WHERE [id]=@id";
                        parms.Clear();
                        parms.Add("@permission_id", InnovatorDataType.item_, defPermId);
                        parms.Add("@id", InnovatorDataType.item_, sourceActivityId);
                        innDb.ExecuteSQL(sql, parms);
                    }

                    // Clone runs while the source activity carries the default permission.
                    newPathId = Clone(cco, sourceActivityId, relatedActivityId);
                }
                finally
                {
                    // The finally block runs even when Clone throws, so the activity gets its
                    // original permission back in either case.
                    if (fFakePermission)
                    {
                        //try not to fail on updating activity restoring its permission
                        sql = @"UPDATE " + activityTable + @"
SET    [permission_id] = @permission_id 
WHERE  [id] = @id 
       AND [permission_id] = @permission_id_def ";
                        // The restore applies only if the row still holds the default permission,
                        // so a permission changed in between, by Clone or by anything else, is not
                        // overwritten.
                        parms.Clear();
                        parms.Add("@id", InnovatorDataType.item_, sourceActivityId);
                        parms.Add("@permission_id", InnovatorDataType.item_, origPermId);
                        parms.Add("@permission_id_def", InnovatorDataType.item_, defPermId);
                        innDb.ExecuteSQL(sql, parms);
                    }
                }
            }
            // Holds the new path's id, or null when the permission select returned no data set and
            // nothing was cloned.
            return newPathId;
        }
    }
}
